Imports PelbeVel
Imports ObtaVia.mdConfig

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager


    ''' <summary>
    ''' Exits maintenance mode for a device looked up directly by its key in mHostObject. A missing
    ''' key and any failure inside the host both end in the Catch and return False, so a caller
    ''' cannot tell "no such device" from "exit failed".
    ''' </summary>
    Public Function Maint_DeviceExitMaintenanceMode(ByVal Device As String, Optional ByVal Username As String = "") As Boolean Implements ISyslogServerManager.Maint_DeviceExitMaintenanceMode
        Try
            ' The result comes straight from SyslogHost.ExitMaintenanceMode; Username is passed
            ' through unchanged and defaults to an empty string.
            Return mHostObject(Device).ExitMaintenanceMode(Username)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Wraps the exit in an ActionResult so the caller gets a reason with the status. There are
    ''' three outcomes: device not found, exit refused by the host, or success. For example, an IP
    ''' with no matching host gives Status False and "No device found with IP Address" followed by
    ''' that IP.
    ''' </summary>
    Public Function Maint_DeviceExitMaintenanceModeByDeviceIP(ByVal DeviceIP As String, Optional ByVal Username As String = "") As ActionResult Implements ISyslogServerManager.Maint_DeviceExitMaintenanceModeByDeviceIP
        Dim tmpresult As New ActionResult
        Try
            ' The lookup returns Nothing when no host matches, which is why the IsNothing check
            ' comes before any call on the device.
            Dim tmpdevice As SyslogHost = getDeviceByDeviceIPAddress(DeviceIP)
            If Not IsNothing(tmpdevice) Then
                If tmpdevice.ExitMaintenanceMode(Username) = True Then
                    tmpresult.Status = True
                    tmpresult.StatusText = "Device with IP Address " & DeviceIP & " exited Maintenance Mode"
                    Return tmpresult
                Else
                    tmpresult.Status = False
                    tmpresult.StatusText = "Device with IP Address " & DeviceIP & " failed to exit Maintenance Mode"
                    Return tmpresult
                End If
            Else
                tmpresult.Status = False
                tmpresult.StatusText = "No device found with IP Address " & DeviceIP
                Return tmpresult
            End If
        Catch ex As Exception
            ' The exception message is dropped. Callers only see a fixed text naming the method,
            ' so the cause has to be found elsewhere.
            tmpresult.Status = False
            tmpresult.StatusText = "Error in Maint_DeviceExitMaintenanceModeByIPAddress"
            Return tmpresult
        End Try

    End Function

    ''' <summary>
    ''' Follows the same three-way result pattern as the IP variant, but resolves the device through
    ''' getDeviceByDeviceID. The DeviceID is echoed in every StatusText.
    ''' </summary>
    Public Function Maint_DeviceExitMaintenanceModeByDeviceID(ByVal DeviceID As String, Optional ByVal Username As String = "") As ActionResult Implements ISyslogServerManager.Maint_DeviceExitMaintenanceModeByDeviceID
        Dim tmpresult As New ActionResult
        Try
            Dim tmpdevice As SyslogHost = getDeviceByDeviceID(DeviceID)
            If Not IsNothing(tmpdevice) Then
                If tmpdevice.ExitMaintenanceMode(Username) = True Then
                    tmpresult.Status = True
                    tmpresult.StatusText = "Device with DeviceID " & DeviceID & " exited Maintenance Mode"
                    Return tmpresult
                Else
                    tmpresult.Status = False
                    tmpresult.StatusText = "Device with DeviceID " & DeviceID & " failed to exit Maintenance Mode"
                    Return tmpresult
                End If
            Else
                tmpresult.Status = False
                tmpresult.StatusText = "No device found with DeviceID " & DeviceID
                Return tmpresult
            End If
        Catch ex As Exception
            tmpresult.Status = False
            tmpresult.StatusText = "Error in Maint_DeviceExitMaintenanceModeByDeviceID"
            Return tmpresult
        End Try

    End Function

    ''' <summary>
    ''' Follows the same pattern again, keyed by device name through getDeviceByDeviceName. Only the
    ''' lookup and the wording of the messages differ from the IP and ID variants.
    ''' </summary>
    Public Function Maint_DeviceExitMaintenanceModeByDeviceName(ByVal DeviceName As String, Optional ByVal Username As String = "") As ActionResult Implements ISyslogServerManager.Maint_DeviceExitMaintenanceModeByDeviceName
        Dim tmpresult As New ActionResult
        Try
            Dim tmpdevice As SyslogHost = getDeviceByDeviceName(DeviceName)
            If Not IsNothing(tmpdevice) Then
                If tmpdevice.ExitMaintenanceMode(Username) = True Then
                    tmpresult.Status = True
                    tmpresult.StatusText = "Device with Device Name " & DeviceName & " exited Maintenance Mode"
                    Return tmpresult
                Else
                    tmpresult.Status = False
                    tmpresult.StatusText = "Device with Device Name " & DeviceName & " failed to exit Maintenance Mode"
                    Return tmpresult
                End If
            Else
                tmpresult.Status = False
                tmpresult.StatusText = "No device found with Device Name " & DeviceName
                Return tmpresult
            End If
        Catch ex As Exception
            tmpresult.Status = False
            tmpresult.StatusText = "Error in Maint_DeviceExitMaintenanceModeByDeviceName"
            Return tmpresult
        End Try
    End Function

    ''' <summary>
    ''' Reads the host's MaintenanceScheduledStatus. An unknown device or any exception reads as
    ''' "not scheduled" (False).
    ''' </summary>
    Public Function Maint_DeviceMaintenanceScheduled(ByVal Device As String) As Boolean Implements ISyslogServerManager.Maint_DeviceMaintenanceScheduled
        Try
            Return mHostObject(Device).MaintenanceScheduledStatus
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the scheduled maintenance time from the host, keyed like mHostObject.
    ''' </summary>
    Public Function Maint_DeviceMaintenanceScheduledDateTime(ByVal Device As String) As Date Implements ISyslogServerManager.Maint_DeviceMaintenanceScheduledDateTime
        Try
            Return mHostObject(Device).MaintenanceScheduledDateTime
        Catch ex As Exception
            ' Nothing converted to Date gives Date's default value (Date.MinValue). Callers should
            ' treat that value as "unknown device or error", not as a real schedule.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Switches the host into management through EnterManagement and returns its Boolean. Errors
    ''' and unknown devices return False.
    ''' </summary>
    Public Function Mgmt_EnableManagement(ByVal Device As String) As Boolean Implements ISyslogServerManager.Mgmt_EnableManagement
        Try
            Return mHostObject(Device).EnterManagement
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The counterpart of Mgmt_EnableManagement. It calls ExitManagement and reports errors as
    ''' False.
    ''' </summary>
    Public Function Mgmt_DisableManagement(ByVal Device As String) As Boolean Implements ISyslogServerManager.Mgmt_DisableManagement
        Try
            Return mHostObject(Device).ExitManagement
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Feeds a remotely received event line into the matching host. Unknown devices are ignored,
    ''' and exceptions are swallowed without logging.
    ''' </summary>
    Public Sub remotePutEvent(ByVal Device As String, ByVal inEvent As String, ByVal UtcTime As Long, ByVal Indate As DateTime) Implements ISyslogServerManager.remotePutEvent
        Try
            If mHostObject.ContainsKey(Device) Then
                ' The Device key is also passed as the source-address argument of puteventdata, so
                ' the event is attributed to the key it was looked up by.
                mHostObject(Device).puteventdata(UtcTime, Indate, Device, inEvent)
            Else
                Exit Sub
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A plain key check on mHostObject. It matches device keys such as the IP addresses the agent
    ''' methods use, not DeviceID values.
    ''' </summary>
    Public Function deviceExist(ByVal Device As String) As Boolean Implements ISyslogServerManager.deviceExist
        Try
            Return mHostObject.ContainsKey(Device)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' DeviceID is not the dictionary key, so this walks every host and compares its DeviceID. It
    ''' stops at the first match, making the cost linear in the number of hosts.
    ''' </summary>
    Public Function deviceIDExist(ByVal DeviceID As String) As Boolean Implements ISyslogServerManager.deviceIDExist
        Try
            Dim tmpHost As SyslogHost
            Dim hostEnumerator As IDictionaryEnumerator
            hostEnumerator = mHostObject.GetEnumerator
            ' A host object that is not a SyslogHost, or is Nothing, would throw on the DeviceID
            ' access. The Catch then turns that into False.
            Do While hostEnumerator.MoveNext
                tmpHost = hostEnumerator.Value
                If tmpHost.DeviceID = DeviceID Then
                    Return True
                End If
            Loop
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the host's WindowsServiceInfo list as held by the host.
    ''' </summary>
    Public Function getWindowsServiceInfo(ByVal Device As String) As List(Of WindowsServiceInfo) Implements ISyslogServerManager.getWindowsServiceInfo
        Try
            If mHostObject.ContainsKey(Device) Then
                Return mHostObject(Device).WindowsServiceInfo
            End If
            ' Nothing here means the device key is unknown.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Delegates to NetworkScannerModule. If the call throws, the empty Catch lets the function
    ''' fall off its end, so the caller receives Nothing.
    ''' </summary>
    Public Function NetScanner_getNetworkScannerlistInfo() As List(Of ScannerDeviceCollectionInfo) Implements ISyslogServerManager.NetScanner_getNetworkScannerlistInfo
        Try
            Return NetworkScannerModule.getNetworkScannerList
        Catch ex As Exception
        End Try
    End Function

    Public Function Netscanner_getAllDiscoverySettingsByList() As List(Of DiscoverySettings) Implements ISyslogServerManager.Netscanner_getAllDiscoverySettingsByList
        Try
            Return NetworkScannerModule.getAllNetworkScannerSettingsByList
        Catch ex As Exception
        End Try

    End Function

    Public Function Netscanner_SaveDeviceDiscoveryList(Devices As DiscoveredDevicesCollection) As ActionResult Implements ISyslogServerManager.Netscanner_SaveDeviceDiscoveryList
        Try

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Loads one scan's DiscoverySettings from disk by its NetworkScanID. Nothing comes back on
    ''' exception, and also whenever the module itself returns Nothing.
    ''' </summary>
    Public Function Netscanner_getDiscoverySettings(ByVal NetworkScanID As String) As DiscoverySettings Implements ISyslogServerManager.Netscanner_getDiscoverySettings
        Try
            Return NetworkScannerModule.loadDiscoverySettingsFromdiskByNetworkScanID(NetworkScanID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Saves discovery settings through NetworkScannerModule and returns that module's
    ''' ActionResult. A Nothing argument is rejected with its own result, before the module is
    ''' called.
    ''' </summary>
    Public Function Netscanner_SaveDiscoverySettings(ByVal Settings As DiscoverySettings) As ActionResult Implements ISyslogServerManager.Netscanner_SaveDiscoverySettings
        Dim tmpresult As New ActionResult
        Try
            If Not IsNothing(Settings) Then
                Return NetworkScannerModule.saveNetworkDiscoverySettings(Settings)
            Else
                tmpresult.Status = False
                tmpresult.StatusText = "No Settings to save"
                Return tmpresult
            End If

        Catch ex As Exception
        Finally
            ' Clearing the local in Finally does not affect the value already being returned,
            ' because Return has evaluated its expression by then.
            tmpresult = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts a scan in two steps. It reloads the saved settings for the ID from disk, then hands
    ''' that object to NetworkScannerStartScan, so only a scan whose settings were saved earlier can
    ''' be started.
    ''' </summary>
    Public Function Netscanner_StartNetworkScan(ByVal NetworkScanID As String) As ActionResult Implements ISyslogServerManager.Netscanner_StartNetworkScan
        Dim tmpresult As New ActionResult
        Try
            ' Settings are always read fresh from disk here, so changes saved through
            ' Netscanner_SaveDiscoverySettings take effect on the next start.
            Dim tmpsettings As DiscoverySettings = NetworkScannerModule.loadDiscoverySettingsFromdiskByNetworkScanID(NetworkScanID)
            If Not IsNothing(tmpsettings) Then
                Return NetworkScannerModule.NetworkScannerStartScan(tmpsettings)
            Else
                tmpresult.Status = False
                tmpresult.StatusText = "No Network Scan Settings found for " & NetworkScanID
                Return tmpresult
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Asks the scanner module whether a scan with this ID is currently running. The answer is
    ''' passed back as the module's ActionResult.
    ''' </summary>
    Public Function Netscanner_checkIfNetworkScanIsActive(ByVal NetworkScanID As String) As ActionResult Implements ISyslogServerManager.Netscanner_checkIfNetworkScanIsActive
        Try
            Return NetworkScannerModule.checkIfNetworkscanActive(NetworkScanID)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the most recent result set stored for a scan ID, as read by the module from its
    ''' result path.
    ''' </summary>
    Public Function Netscanner_getLatestNetworkScanResults(NetworkScanID As String) As DiscoveredDevicesCollection Implements ISyslogServerManager.Netscanner_getLatestNetworkScanResults
        Try
            Return NetworkScannerModule.getLatestNetworkScanFromPathByID(NetworkScanID)
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Lists every stored result file for a scan ID. Each entry can be opened with
    ''' NetScanner_getNetworkScanByFilename.
    ''' </summary>
    Public Function NetScanner_getAllNetworkScanFilesByID(NetworkscanID As String) As List(Of ScannerNetworkScanInfo) Implements ISyslogServerManager.NetScanner_getAllNetworkScanFilesByID
        Try
            Return NetworkScannerModule.getAllNetworkScanFromPathByID(NetworkscanID)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Loads a single stored scan result by file name, typically one taken from
    ''' NetScanner_getAllNetworkScanFilesByID.
    ''' </summary>
    Public Function NetScanner_getNetworkScanByFilename(NetworkScanFile As String) As DiscoveredDevicesCollection Implements ISyslogServerManager.NetScanner_getNetworkScanByFilename
        Try
            Return NetworkScannerModule.getNetworkScanFromFilename(NetworkScanFile)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Deletes a scan by removing its saved discovery settings from disk through the module.
    ''' </summary>
    Public Function Netscanner_DeleteNetworkScan(ByVal NetworkScanID As String) As ActionResult Implements ISyslogServerManager.Netscanner_DeleteNetworkScan
        Try
            Return NetworkScannerModule.DeleteDiscoverySettingsFromDisk(NetworkScanID)
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Forwards an agent update request for the given DeviceID and IP to AgentService. Any
    ''' exception is swallowed, so the caller gets no feedback.
    ''' </summary>
    Public Sub UpdateAgent(ByVal DeviceID As String, ByVal IPAddress As String) Implements ISyslogServerManager.UpdateAgent
        Try

            AgentService.AgentUpdate(DeviceID, IPAddress)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handshake for a Windows agent. Returning the server's ServerID means the agent is accepted,
    ''' and an empty string means it is not. With DeviceAutoDiscovery on, an unknown IP is
    ''' registered as a granted WINDOWSAGENT device and then accepted. With it off, the IP is only
    ''' counted in the not-granted list and persisted.
    ''' </summary>
    Public Function AgentHereIAm(ByVal DeviceID As String, ByVal IPAddress As String) As String Implements ISyslogServerManager.AgentHereIAm
        Try
            ' Debug tracing goes through the error-message channel of ServerDBlog, only when agent
            ' debugging is enabled.
            If ServerConfiguration.DebugAgentCommunication Then
                ServerDBlog.SendErrorMessage("AgentHereIam", "DeviceID : " + DeviceID + " IP Address : " + IPAddress)
            End If

            ' An IP that is already granted short-circuits the handshake with no registration
            ' work.
            If checkGrantedHost(IPAddress) Then
                Return mdConfig.ServerConfiguration.ServerID
            Else
                ' Auto discovery decides whether an unknown agent is admitted. When it is off, the
                ' agent is only recorded as not granted.
                If mdConfig.ServerConfiguration.DeviceAutoDiscovery Then
                    'We allow device discovery
                    Try
                        ' An IP already in the not-granted list is promoted. It gets a granted
                        ' entry, is removed from the not-granted list, and is registered with the
                        ' server.
                        If checkNotGrantedHost(IPAddress) Then
                            Dim grantedDevice As New GrantedDeviceClass
                            ' With name lookup on, the DNS name is used when it resolves to a
                            ' non-empty string. Otherwise the IP doubles as the hostname.
                            If mdConfig.ServerConfiguration.DeviceNameLookup Then
                                Dim tmpHostname As String = getDNSName(IPAddress)
                                If Not String.IsNullOrEmpty(tmpHostname) Then
                                    grantedDevice.Hostname = tmpHostname
                                Else
                                    grantedDevice.Hostname = IPAddress
                                End If
                            Else
                                grantedDevice.Hostname = IPAddress
                            End If
                            grantedDevice.deviceID = DeviceID
                            grantedDevice.IPAddress = IPAddress
                            grantedDevice.DeviceType = "WINDOWSAGENT"

                            ' The granted entry is added before the not-granted entry is removed
                            ' and the device registered. If a later step throws, the inner Catch
                            ' only logs it, and the agent still receives the ServerID.
                            GrantedHosts.Add(grantedDevice)
                            ' Removing the IP here means the next handshake from it takes the
                            ' granted path directly.
                            notGrantedHosts.DeleteSource(IPAddress)
                            mdConfig.AddNewDeviceToServer(IPAddress, grantedDevice.Hostname)

                        Else
                            ' A brand-new IP, never seen as not granted, uses the IP as hostname
                            ' and skips DNS lookup.
                            Dim grantedDevice As New GrantedDeviceClass
                            grantedDevice.deviceID = DeviceID
                            grantedDevice.Hostname = IPAddress
                            grantedDevice.IPAddress = IPAddress
                            grantedDevice.DeviceType = "WINDOWSAGENT"
                            GrantedHosts.Add(grantedDevice)
                            ' The hostname is passed as an empty string here, unlike the promotion
                            ' path, which passes the resolved or IP hostname.
                            mdConfig.AddNewDeviceToServer(IPAddress, "")
                            ' A device row is created only for the MySQL and MSSQL database types.
                            ' It starts with DeviceState.Unknown and zero values, and its result
                            ' is not acted on.
                            If ServerConfiguration.DSN_DatabaseType = DatabaseType.MySQL Or ServerConfiguration.DSN_DatabaseType = DatabaseType.MSSQL Then
                                Dim result As New Boolean
                                result = ServerDBlog.CreateDevice(grantedDevice.deviceID, IPAddress, grantedDevice.Hostname, 0, DeviceState.Unknown, 0, "")
                                If result = False Then

                                Else

                                End If

                            End If

                        End If
                    Catch ex As Exception
                        ServerDBlog.SendErrorMessage("Error in AgentHereIam DeviceDiscovert ", ex.Message)
                    End Try

                Else
                    ' A repeat from a known not-granted IP increments that entry's syslogCount in
                    ' memory and is refused, without saving the file.
                    If checkNotGrantedHost(IPAddress) Then
                        ' Find returns the index of the matching entry, which then addresses
                        ' Items. For example, a third handshake from the same IP raises the count
                        ' from 2 to 3.
                        notGrantedHosts.Items(notGrantedHosts.Find(IPAddress)).syslogCount += 1
                        Return ""
                    End If
                    ' A first-time unknown IP starts with syslogCount 1 and uses the IP as its
                    ' HostName.
                    Dim sHostnew As New notGrantedDeviceClass
                    sHostnew.HostName = IPAddress
                    sHostnew.syslogCount = 1
                    notGrantedHosts.Add(sHostnew)
                    ' The not-granted list is written to notgranted.xml under AppPath only when a
                    ' new entry is added.
                    SaveNotGrantedHosts(AppPath + "\notgranted.xml", notGrantedHosts)
                    Return ""
                End If

                ' This is reached only on the auto-discovery path. The agent is accepted even if
                ' the inner registration logged an error.
                Return mdConfig.ServerConfiguration.ServerID

            End If

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("Error in AgentHereIam", ex.Message)
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Heartbeat from an agent. The host is found by IPAddress, not DeviceID, so an agent must be
    ''' registered under its IP key.
    ''' </summary>
    Public Function AgentImAlive(ByVal DeviceID As String, ByVal IPAddress As String) As Boolean Implements ISyslogServerManager.AgentImAlive
        Try
            If mdConfig.ServerConfiguration.DebugAgentCommunication Then
                ServerDBlog.SendErrorMessage("AgentImAlive ", IPAddress + " DeviceID : " + DeviceID + " Sends AgentImAlive to the server")
            End If
            ' Heartbeats from unregistered IPs are ignored, yet the method still returns True. The
            ' Boolean therefore reports only whether an exception occurred.
            If mHostObject.ContainsKey(IPAddress) Then
                mHostObject(IPAddress).AgentImAlive()
            End If
            ' A True result is not a confirmation that any host recorded the heartbeat.
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentImAlive ", "Error in AgentImAlive : From " & IPAddress & " : " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passes an agent-measured response time to the host registered under the IP. Unknown IPs are
    ''' ignored, and errors are logged with the sender's IP.
    ''' </summary>
    Public Sub AgentSendResponseTime(ByVal DeviceID As String, ByVal IPAddress As String, ByVal ResponseTime As Integer) Implements ISyslogServerManager.AgentSendResponseTime
        Try
            If mdConfig.ServerConfiguration.DebugAgentCommunication Then
                ServerDBlog.SendErrorMessage("AgentSendResponseTime ", IPAddress + " DeviceID : " + DeviceID + " Sends AgentSendResponseTime to the server")
            End If
            If mHostObject.ContainsKey(IPAddress) Then
                mHostObject(IPAddress).AgentResponseTime(ResponseTime)
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentSendResponseTime ", "Error in AgentSendResponseTime : From " & IPAddress & " : " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Direct event delivery from an agent into the host keyed by IP. Like AgentImAlive, it returns
    ''' True for unknown IPs and False only on an exception.
    ''' </summary>
    Public Function AgentSendEvent(ByVal DeviceID As String, ByVal IPAddress As String, ByVal utctime As Long, ByVal indate As DateTime, ByVal inEvent As String) As Boolean Implements ISyslogServerManager.AgentSendEvent
        Try
            If mdConfig.ServerConfiguration.DebugAgentCommunication Then
                ServerDBlog.SendErrorMessage("AgentSendEvent ", "Received Windows Eventlog data From " & IPAddress + " DeviceID : " & DeviceID)
            End If
            If mHostObject.ContainsKey(IPAddress) Then
                ' The IP is passed as the event's source address, matching how remotePutEvent
                ' passes its key.
                mHostObject(IPAddress).puteventdata(utctime, indate, IPAddress, inEvent)
            End If
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentSendEvent ", "Error in AgentSendEvent : From " & IPAddress & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike AgentSendEvent, this path bypasses mHostObject entirely. It wraps the agent's
    ''' DbQueueData in a syslogQueueData and enqueues it on SyslogInputQueue, so the IP does not
    ''' need to be a registered host here.
    ''' </summary>
    Public Function AgentSendEventDbQueue(ByVal IPAddress As String, ByVal DeviceID As String, ByVal Eventdata As DbQueueData) As Boolean Implements ISyslogServerManager.AgentSendEventDbQueue
        Try
            If mdConfig.ServerConfiguration.DebugAgentCommunication Then

            End If
            Dim tmplog As New syslogQueueData
            ' The queue entry is stamped with the server's local receive time, not a time supplied
            ' by the agent.
            tmplog.datetime = DateTime.Now
            tmplog.SourceAddresse = IPAddress
            tmplog.data = "WindowsEventLog"
            tmplog.EvtProtocol = EventProtocol.WinEventLog
            tmplog.EventQueueData = Eventdata
            ' The placeholder text "WindowsEventLog" in data, together with EvtProtocol
            ' WinEventLog, marks the entry so that the queue consumer can treat EventQueueData as
            ' the payload instead of a raw syslog line.
            SyslogInputQueue.Putsyslogdata(tmplog)
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentSendEventDbQueue ", "Error in AgentSendEventDbQueue : From " & IPAddress & " : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Forwards a CPU-usage sample with its UTC timestamp to the host registered under the IP.
    ''' Unregistered IPs are ignored, but the call still returns True.
    ''' </summary>
    Public Function AgentPerfCPU(ByVal DeviceID As String, IPAddress As String, UTCTime As Long, CPUUsage As Integer) As Boolean Implements ISyslogServerManager.AgentPerfCPU
        Try
            If mdConfig.ServerConfiguration.DebugAgentCommunication Then
                ServerDBlog.SendErrorMessage("AgentPerfCPU ", IPAddress + " DeviceID : " + DeviceID + " Sends AgentPerfCPUInformation to the server")
            End If
            If mHostObject.ContainsKey(IPAddress) Then
                ' DeviceID and IPAddress are passed along with the sample, so the host receives
                ' the agent's own identifiers rather than only its dictionary key.
                mHostObject(IPAddress).AgentAddPerfCpu(DeviceID, IPAddress, UTCTime, CPUUsage)
            End If
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("AgentPerfCPU ", ex.Message)
            Return False
        End Try
    End Function



End Class
