Imports System.Threading
Imports System.Net.Sockets
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Net
Imports PelbeVel
Imports NSWMI
Imports NSslackClient
Imports NSMSTeams
Imports FGServerCommGeneral
Imports LiteDB
Imports NSSnmpInfo


Partial Public Class SyslogHost


    ''' <summary>
    ''' The existing DeviceConfiguration object is updated in place rather than replaced, so members
    ''' not assigned here keep their current values; WMIAgentLessEventLog, used when a WMI agent is
    ''' created, is one of them. Several stored values are read before they are overwritten, which
    ''' makes the order of steps matter.
    ''' </summary>
    Public Sub UpdateDeviceConfiguration(ByVal Settings As DeviceSettings)
        Try

            RaiseEvent WriteToErrorLog("UpdateDeviceConfiguration " & IPAddress, "Started")

            ' Update Devicesettings
            With DeviceConfiguration
                .HostName = Settings.HostName
                .IPAddress = Settings.IPAddress
                .DeviceID = Settings.DeviceID
                .NetworkAgentID = Settings.NetworkAgentID
                .State = Settings.State
                .Status = Settings.Status
                .MaintenanceScheduled = Settings.MaintenanceScheduled
                .MaintenanceScheduledDate = Settings.MaintenanceScheduledDate
                .AgentEnabled = Settings.AgentEnabled
                .DeviceType = Settings.DeviceType
                .Location = Settings.Location
                .DeviceGroup = Settings.DeviceGroup
                .Description = Settings.Description
                .Note = Settings.Note

                ' This inner Try covers the SNMP and monitor block only. If a step here throws,
                ' the error is logged with the "SNMP" tag and the members after that step in this
                ' block keep their old values. The shell, web, folder and credential updates and
                ' the final save still run.
                Try
                    ' The queue counter and timer-state flag are reset on every update, whatever
                    ' the incoming settings hold.
                    .LogFileQueueCounts = 0
                    .LogFileQueueTimerState = True

                    .SNMPReadCommunity = Settings.SNMPReadCommunity
                    .SNMPWriteCommunity = Settings.SNMPWriteCommunity
                    .SNMPVersion = Settings.SNMPVersion

                    .SNMPInterfacesSupport64bit = Settings.SNMPInterfacesSupport64bit

                    .AvailabilityLastMonitorDateTime = Settings.AvailabilityLastMonitorDateTime
                    .AvailabilityLastSuccesFullMonitorDateTime = Settings.AvailabilityLastSuccesFullMonitorDateTime
                    ' This value is taken from this instance's own SNMPLastStatisticsDateTime,
                    ' turned into a string, so the value carried in Settings is not used.
                    .SNMPLastStatisticsDatetime = SNMPLastStatisticsDateTime.ToString
                    .StatisticsEnableSNMP = Settings.StatisticsEnableSNMP
                    .SNMPStatisticsInterval = Settings.SNMPStatisticsInterval

                    .SNMPInterfaces = Settings.SNMPInterfaces

                    .SNMP_Location = Settings.SNMP_Location
                    .SNMP_SysContact = Settings.SNMP_SysContact
                    .SNMP_SysDescr = Settings.SNMP_SysDescr
                    .SNMP_SysName = Settings.SNMP_SysName
                    .SNMP_SysObjectID = Settings.SNMP_SysObjectID
                    .SNMP_SysServices = Settings.SNMP_SysServices
                    .SNMP_SysUPTime = Settings.SNMP_SysUPTime

                    .AvailabilitySysUptime = Settings.AvailabilitySysUptime

                    ' Timers follow one pattern. If a feature is enabled and has no timer, it is
                    ' started. If it is disabled and a timer exists, the timer is disposed and set
                    ' to Nothing, so a later enable creates a fresh one. If it is enabled and
                    ' already running, the statistics timer is left as is, so a changed
                    ' SNMPStatisticsInterval does not reschedule it here. StatisticsEnableSNMP and
                    ' the interval are already stored above when StartSNMPStatistics runs.
                    If Settings.StatisticsEnableSNMP = True Then

                        If IsNothing(snmpStatisticsTimer) Then
                            If Not StartSNMPStatistics() Then
                                RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "Error when starting snmpstatistics")
                            Else
                                RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "snmpstatistics started")
                            End If
                        End If
                    ElseIf Settings.StatisticsEnableSNMP = False Then
                        If Not IsNothing(snmpStatisticsTimer) Then
                            snmpStatisticsTimer.Dispose()
                            snmpStatisticsTimer = Nothing
                            RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "snmpstatistics stopped")
                        End If
                    End If
                    ' The new interval is stored before the start call below, so the configuration
                    ' already holds it when the monitor is started.
                    .AvailabilityMonitorInterval = Settings.AvailabilityMonitorInterval
                    ' AvailabilityMonitorEnable on the configuration is only assigned further
                    ' down, so while the monitor is being started or stopped the configuration
                    ' still shows the previous enable flag.
                    If Settings.AvailabilityMonitorEnable = True Then
                        If IsNothing(AvailabilityTimer) Then
                            If Not StartAvailabilityMonitor() Then
                                RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "AvailabilityMonitor failed to start")
                            Else
                                RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "AvailabilityMonitor Started")
                            End If
                        End If

                    ElseIf Settings.AvailabilityMonitorEnable = False Then
                        If Not IsNothing(AvailabilityTimer) Then
                            AvailabilityTimer.Dispose()
                            AvailabilityTimer = Nothing
                            RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "AvailabilityMonitor Stopped")
                            ' When a running availability timer is stopped, an Available or
                            ' Unreachable status from Settings is replaced by UnrelatedEvent;
                            ' other statuses stay. For example, Status Unreachable with a live
                            ' timer becomes UnrelatedEvent. If no timer existed, the branch is
                            ' skipped and Unreachable is kept as copied.
                            If Settings.Status = DeviceStatus.Available Or Settings.Status = DeviceStatus.Unreachable Then
                                .Status = DeviceStatus.UnrelatedEvent 'not related events
                            End If
                        End If
                    End If

                    .AvailabilityMonitorEnable = Settings.AvailabilityMonitorEnable
                    .AvailabilityType = Settings.AvailabilityType

                    .SNMPMonitoringEnable = Settings.SNMPMonitoringEnable
                    .SNMPMonitorInterval = Settings.SNMPMonitorInterval
                    ' Unlike the other two timers, a running discovery timer is rescheduled when
                    ' the interval changes. The comparison is made before the stored value is
                    ' overwritten, so it sees the change. The interval is in minutes: changing 15
                    ' to 30 gives a 30-minute TimeSpan, and Change sets both due time and period
                    ' to it, so the next run is 30 minutes from now.
                    If Settings.SNMPDiscoveryEnable = True Then
                        If IsNothing(snmpDiscoveryTimer) Then
                            ' On this start path the stored SNMPDiscoveryInterval is not assigned
                            ' from Settings before StartSNMPDiscovery runs.
                            If Not StartSNMPDiscovery() Then
                                RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "SNMPDiscoveryMonitor failed to start")
                            Else
                                RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "SNMPDiscovertMonitor Started")
                            End If
                        Else
                            If Not .SNMPDiscoveryInterval.Equals(Settings.SNMPDiscoveryInterval) Then
                                .SNMPDiscoveryInterval = Settings.SNMPDiscoveryInterval
                                Dim spanDiscovery As New TimeSpan(0, .SNMPDiscoveryInterval, 0)
                                snmpDiscoveryTimer.Change(spanDiscovery, spanDiscovery)
                            Else
                                .SNMPDiscoveryInterval = Settings.SNMPDiscoveryInterval
                            End If

                        End If
                    ElseIf Settings.SNMPDiscoveryEnable = False Then
                        ' With discovery off, the interval is still stored, so a later start uses
                        ' the value kept in the configuration.
                        .SNMPDiscoveryInterval = Settings.SNMPDiscoveryInterval
                        If Not IsNothing(snmpDiscoveryTimer) Then
                            snmpDiscoveryTimer.Dispose()
                            snmpDiscoveryTimer = Nothing
                            RaiseEvent WriteToErrorLog("SaveDeviceConfiguration " & DeviceConfiguration.IPAddress, "SNMPDiscoveryMonitor Stopped")
                        End If
                    End If

                    ' The enable flag is stored only after the timer has been started or stopped,
                    ' as with availability.
                    .SNMPDiscoveryEnable = Settings.SNMPDiscoveryEnable
                Catch ex As Exception
                    RaiseEvent WriteToErrorLog("SaveDeviceConfiguration - SNMP ", ex.Message)
                End Try
                .ManaulShellUsernamePassword = Settings.ManaulShellUsernamePassword
                .ConsoleUsername = Settings.ConsoleUsername
                .ConsolePassword = Settings.ConsolePassword
                .EnablePassword = Settings.EnablePassword
                .ShellPort = Settings.ShellPort
                .ShellProtocol = Settings.ShellProtocol
                .ManualWebUsernamePassword = Settings.ManualWebUsernamePassword
                .WebManagementBrowser = Settings.WebManagementBrowser
                .WebManagementEnable = Settings.WebManagementEnable
                .WebManagementURL = Settings.WebManagementURL
                .WebManagementProtocol = Settings.WebManagementProtocol
                .WebManagementPort = Settings.WebManagementPort
                .HttpsUsername = Settings.HttpsUsername
                .HttpsPassword = Settings.HttpsPassword
                .LogRemoteFileFolder = Settings.LogRemoteFileFolder
                .LogFileFolder = Settings.LogFileFolder
                .ErrorFileFolder = Settings.ErrorFileFolder
                .TransferFolder = Settings.TransferFolder
                .LogFileType = Settings.LogFileType
                .Archivefolder = Settings.Archivefolder
                .ArchiveLogfile = Settings.ArchiveLogfile
                .SaveSyslogToFile = Settings.SaveSyslogToFile
                .SaveSyslogToDB = Settings.SaveSyslogToDB
                .SaveSyslogToRemoteFile = Settings.SaveSyslogToRemoteFile

                .OverrideDefLogFileFolder = Settings.OverrideDefLogFileFolder

                ' This applies only when the default log folder is overridden. A custom folder
                ' that exists is used as is. A missing one gets the device IP appended as a
                ' subfolder, and that subfolder is created. For example, a missing "D:\logs"
                ' becomes "D:\logs\<ip>". An empty custom folder falls back to
                ' "<DefLogFileFolder>\<ip>" and the override flag is cleared.
                If .OverrideDefLogFileFolder = True Then
                    If Not String.IsNullOrEmpty(.LogFileFolder) Then
                        If Not mdSyslogfilesfolders.CheckFolder(.LogFileFolder) Then
                            mdSyslogfilesfolders.CreateFolder(.LogFileFolder & "\" & Settings.IPAddress)
                            .LogFileFolder &= "\" & Settings.IPAddress
                        End If
                    Else
                        mdSyslogfilesfolders.CheckCreateFolder(ServerConfiguration.DefLogFileFolder & "\" & Settings.IPAddress)
                        .LogFileFolder = ServerConfiguration.DefLogFileFolder & "\" & Settings.IPAddress
                        .OverrideDefLogFileFolder = False
                    End If

                End If

                ' This second check runs for every device, with or without override. An existing
                ' folder is kept; a missing one gets "\<ip>" appended and created; an empty one
                ' becomes "<DefLogFileFolder>\<ip>". A folder the override step just created is
                ' found by CheckFolder here, so the IP is not appended a second time as long as
                ' CreateFolder made it.
                If Not String.IsNullOrEmpty(.LogFileFolder) Then
                    If Not mdSyslogfilesfolders.CheckFolder(.LogFileFolder) Then
                        mdSyslogfilesfolders.CreateFolder(.LogFileFolder & "\" & Settings.IPAddress)
                        .LogFileFolder &= "\" & Settings.IPAddress
                    End If
                Else
                    If Not mdSyslogfilesfolders.CheckFolder(ServerConfiguration.DefLogFileFolder & "\" & Settings.IPAddress) Then
                        mdSyslogfilesfolders.CreateFolder(ServerConfiguration.DefLogFileFolder & "\" & Settings.IPAddress)
                        .LogFileFolder = ServerConfiguration.DefLogFileFolder & "\" & Settings.IPAddress
                    Else
                        .LogFileFolder = ServerConfiguration.DefLogFileFolder & "\" & Settings.IPAddress
                    End If
                End If

                ' The remote log folder follows the same rule, with DefRemoteLogFileFolder as the
                ' fallback root.
                If Not String.IsNullOrEmpty(.LogRemoteFileFolder) Then
                    If Not mdSyslogfilesfolders.CheckFolder(.LogRemoteFileFolder) Then
                        mdSyslogfilesfolders.CreateFolder(.LogRemoteFileFolder & "\" & Settings.IPAddress)
                        .LogRemoteFileFolder &= "\" & Settings.IPAddress
                    End If
                Else
                    If Not mdSyslogfilesfolders.CheckFolder(ServerConfiguration.DefRemoteLogFileFolder & "\" & Settings.IPAddress) Then
                        mdSyslogfilesfolders.CreateFolder(ServerConfiguration.DefRemoteLogFileFolder & "\" & Settings.IPAddress)
                        .LogRemoteFileFolder = ServerConfiguration.DefRemoteLogFileFolder & "\" & Settings.IPAddress
                    Else
                        .LogRemoteFileFolder = ServerConfiguration.DefRemoteLogFileFolder & "\" & Settings.IPAddress
                    End If
                End If
                ' The archive folder is always set to "<DefArchiveFolder>\<ip>", replacing the
                ' Archivefolder copied from Settings above. OverrideDefarchiveFolder is stored
                ' afterwards and not consulted. The two branches differ only in creating the
                ' folder.
                If Not mdSyslogfilesfolders.CheckFolder(ServerConfiguration.DefArchiveFolder & "\" & Settings.IPAddress) Then
                    mdSyslogfilesfolders.CreateFolder(ServerConfiguration.DefArchiveFolder & "\" & Settings.IPAddress)
                    .Archivefolder = ServerConfiguration.DefArchiveFolder & "\" & Settings.IPAddress
                Else
                    .Archivefolder = ServerConfiguration.DefArchiveFolder & "\" & Settings.IPAddress
                End If

                .OverrideDefarchiveFolder = Settings.OverrideDefarchiveFolder
                .OverrideDefErrorFileFolder = Settings.OverrideDefErrorFileFolder
                ' An empty or Nothing error folder falls back to the server default, whether or
                ' not the override flag is set.
                If String.IsNullOrEmpty(.ErrorFileFolder) = True Then .ErrorFileFolder = ServerConfiguration.DefErrorFileFolder
                If .OverrideDefErrorFileFolder = True Then
                    If .ErrorFileFolder = "" Then .ErrorFileFolder = ServerConfiguration.DefErrorFileFolder
                End If

                .OverrideDefTransferFolder = Settings.OverrideDefTransferFolder
                ' In VB a Nothing string compares equal to "", so a Nothing transfer folder also
                ' gets the server default.
                If .TransferFolder = "" Then .TransferFolder = ServerConfiguration.DefTransferFolder
                If .OverrideDefTransferFolder = True Then
                    If .TransferFolder = "" Then .TransferFolder = ServerConfiguration.DefTransferFolder
                End If
                .InternalIPAddressArray = Settings.InternalIPAddressArray
                .StatisticsEnable = Settings.StatisticsEnable
                .StatisticsSaveSourceEventData = Settings.StatisticsSaveSourceEventData
                .ForensicsSaveSourceEventData = Settings.ForensicsSaveSourceEventData
                .SoftwareVersion = Settings.SoftwareVersion
                .FirmwareVersion = Settings.FirmwareVersion
                .HardwareVersion = Settings.HardwareVersion
                .DeviceModel = Settings.DeviceModel
                .DeviceVendor = Settings.DeviceVendor
                .SerialNumber = Settings.SerialNumber

                ' Credential objects are not taken from Settings. Each one is re-read from
                ' ServerDBlog by its ID on every update, and an empty or Nothing ID clears the
                ' object, so a removed credential does not stay attached.
                .CredentialSNMP_ID = Settings.CredentialSNMP_ID
                If Not String.IsNullOrEmpty(.CredentialSNMP_ID) Then
                    .CredentialSNMP = ServerDBlog.GetDeviceCredential(.CredentialSNMP_ID)
                Else
                    .CredentialSNMP = Nothing
                End If
                .CredentialTelnetSSH_ID = Settings.CredentialTelnetSSH_ID
                If Not String.IsNullOrEmpty(.CredentialTelnetSSH_ID) Then
                    .CredentialTelnetSSH = ServerDBlog.GetDeviceCredential(.CredentialTelnetSSH_ID)
                Else
                    .CredentialTelnetSSH = Nothing
                End If
                .CredentialVMware_ID = Settings.CredentialVMware_ID
                If Not String.IsNullOrEmpty(.CredentialVMware_ID) Then
                    .CredentialVMware = ServerDBlog.GetDeviceCredential(.CredentialVMware_ID)
                Else
                    .CredentialVMware = Nothing
                End If
                .CredentialWeb_ID = Settings.CredentialWeb_ID
                If Not String.IsNullOrEmpty(.CredentialWeb_ID) Then
                    .CredentialWeb = ServerDBlog.GetDeviceCredential(.CredentialWeb_ID)
                Else
                    .CredentialWeb = Nothing
                End If
                .CredentialRedfish_ID = Settings.CredentialRedfish_ID
                If Not String.IsNullOrEmpty(.CredentialRedfish_ID) Then
                    .CredentialRedfish = ServerDBlog.GetDeviceCredential(.CredentialRedfish_ID)
                Else
                    .CredentialRedfish = Nothing
                End If

                ' A WMI credential ID is what switches WMIEnable on; Settings carries no separate
                ' flag for it. An existing agent only receives the new credential. A new agent is
                ' built from the credential, the IP and the current WMIAgentLessEventLog, and its
                ' event handlers are attached once there. Because the agent is reused afterwards,
                ' handlers are not added again and events are not delivered twice. In both cases
                ' IsConnected is checked and only logged.
                .CredentialWMI_ID = Settings.CredentialWMI_ID
                If Not String.IsNullOrEmpty(.CredentialWMI_ID) Then
                    .CredentialWMI = ServerDBlog.GetDeviceCredential(.CredentialWMI_ID)
                    .WMIEnable = True
                    If Not IsNothing(WMIAgent) Then
                        WMIAgent.Credential = .CredentialWMI
                        If Not WMIAgent.IsConnected Then
                            RaiseEvent WriteToErrorLog("UpdateDeviceConfiguration " & IPAddress, "Failed to Start WMI Agent")
                        End If
                    Else
                        WMIAgent = New WMIClass(.CredentialWMI, .IPAddress, .WMIAgentLessEventLog)
                        AddHandler WMIAgent.UpdateMonitor, AddressOf UpdateMonitorStatus
                        AddHandler WMIAgent.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                        AddHandler WMIAgent.WMIProcess, AddressOf WMIProcessHandler
                        AddHandler WMIAgent.WMIError, AddressOf WMIErrorHandler
                        AddHandler WMIAgent.WMIEventLog, AddressOf WMIEventLogHandler
                        AddHandler WMIAgent.ReturnWMIInOutAllCounters, AddressOf saveWMIInOutAllCounters
                        AddHandler WMIAgent.WMIDebug, AddressOf WMIDebugHandler
                        If Not WMIAgent.IsConnected Then
                            RaiseEvent WriteToErrorLog("UpdateDeviceConfiguration " & IPAddress, "Failed to Start WMI Agent")
                        End If
                    End If
                Else
                    ' Clearing the ID turns WMIEnable off; the WMIAgent instance and its handlers
                    ' are not touched here.
                    .CredentialWMI = Nothing
                    .WMIEnable = False
                End If

            End With

            ' The file name uses Settings.IPAddress, and the database row is keyed by
            ' DeviceConfiguration.IPAddress, which equals it after the copy above.
            ' LoadDeviceConfiguration reads the file named by this instance's IPAddress, so an IP
            ' change here writes a file that load will not pick up under the old name.
            Dim filename As String = ServerConfiguration.ProfilePath & "\" & Settings.IPAddress & "_devconf.xml"
            SaveDeviceConfigurationToDisk(filename, DeviceConfiguration)
            ServerDBlog.UpdateDeviceSettings(DeviceConfiguration.IPAddress, DeviceConfiguration)

            RaiseEvent WriteToErrorLog("UpdateDeviceConfiguration " & IPAddress, "Stopped")
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("UpdateDeviceConfiguration", ex.Message)
        End Try
    End Sub

    Public Sub LoadDeviceConfiguration()
        Try
            RaiseEvent WriteToErrorLog("LoadDeviceConfiguration " & IPAddress, "Started")
            ' The profile path is built the same way UpdateDeviceConfiguration saves it, from the
            ' instance IPAddress.
            LoadDeviceConfigurationFromDisk(ServerConfiguration.ProfilePath & "\" & IPAddress & "_devconf.xml")
            RaiseEvent WriteToErrorLog("LoadDeviceConfiguration " & IPAddress, "Stopped")
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("LoadDeviceConfiguration Call Error" & IPAddress, ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Unlike the update path, DeviceConfiguration is replaced wholesale by the deserialized
    ''' object. The steps then run in order: folder repair, availability start, credential lookup,
    ''' SNMP monitors and statistics, discovery, SNMP version default, interfaces, maintenance,
    ''' status reset. A missing file or bad XML throws before the assignment, so the previous
    ''' configuration stays and the rest is skipped, with only a log entry.
    ''' </summary>
    Public Sub LoadDeviceConfigurationFromDisk(ByVal mypath As String)
        Dim serializer As System.Xml.Serialization.XmlSerializer
        Try

            RaiseEvent WriteToErrorLog("LoadDeviceConfigurationFromDisk " & IPAddress, "Started")

            serializer = New System.Xml.Serialization.XmlSerializer(GetType(DeviceSettings))
            ' The file is opened with shared read/write access. The Using block closes it before
            ' any SaveDeviceConfigurationToDisk call below rewrites the same file.
            Using fs As New FileStream(mypath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim dt As DeviceSettings = serializer.Deserialize(fs)
                DeviceConfiguration = dt
            End Using
            serializer = Nothing

            ' On load a set but missing log folder is replaced by "<AppPath>\logfiles\<ip>" rather
            ' than extended. That change reaches disk only if a later repair in this method saves
            ' the file. An empty folder gets the server default and the file is rewritten at once,
            ' so the next load reads a filled path.
            If DeviceConfiguration.LogFileFolder <> "" Then
                If Not mdSyslogfilesfolders.CheckFolder(DeviceConfiguration.LogFileFolder) Then
                    mdSyslogfilesfolders.CheckCreateFolder(mdSyslogfilesfolders.AppPath & "\logfiles\" & DeviceConfiguration.IPAddress)
                    DeviceConfiguration.LogFileFolder = mdSyslogfilesfolders.AppPath & "\logfiles\" & DeviceConfiguration.IPAddress
                End If
            Else
                DeviceConfiguration.LogFileFolder = ServerConfiguration.DefLogFileFolder & "\" & DeviceConfiguration.IPAddress
                mdSyslogfilesfolders.CheckCreateFolder(ServerConfiguration.DefLogFileFolder & "\" & DeviceConfiguration.IPAddress)
                Dim filename As String = ServerConfiguration.ProfilePath & "\" & DeviceConfiguration.IPAddress & "_devconf.xml"
                SaveDeviceConfigurationToDisk(filename, DeviceConfiguration)
            End If
            ' The remote log folder is repaired the same way, under "remotelogfiles" or
            ' DefRemoteLogFileFolder.
            If DeviceConfiguration.LogRemoteFileFolder <> "" Then
                If Not mdSyslogfilesfolders.CheckFolder(DeviceConfiguration.LogRemoteFileFolder) Then
                    mdSyslogfilesfolders.CheckCreateFolder(mdSyslogfilesfolders.AppPath & "\remotelogfiles\" & DeviceConfiguration.IPAddress)
                    DeviceConfiguration.LogRemoteFileFolder = mdSyslogfilesfolders.AppPath & "\remotelogfiles\" & DeviceConfiguration.IPAddress
                End If
            Else
                DeviceConfiguration.LogRemoteFileFolder = ServerConfiguration.DefRemoteLogFileFolder & "\" & DeviceConfiguration.IPAddress
                mdSyslogfilesfolders.CheckCreateFolder(ServerConfiguration.DefRemoteLogFileFolder & "\" & DeviceConfiguration.IPAddress)
                Dim filename As String = ServerConfiguration.ProfilePath & "\" & DeviceConfiguration.IPAddress & "_devconf.xml"
                SaveDeviceConfigurationToDisk(filename, DeviceConfiguration)
            End If

            ' Archivefolder is overwritten and saved only when "<DefArchiveFolder>\<ip>" does not
            ' exist yet; otherwise the value read from the file is kept.
            If Not mdSyslogfilesfolders.CheckFolder(ServerConfiguration.DefArchiveFolder & "\" & DeviceConfiguration.IPAddress) Then
                DeviceConfiguration.Archivefolder = ServerConfiguration.DefArchiveFolder & "\" & DeviceConfiguration.IPAddress
                mdSyslogfilesfolders.CheckCreateFolder(ServerConfiguration.DefArchiveFolder & "\" & DeviceConfiguration.IPAddress)
                Dim filename As String = ServerConfiguration.ProfilePath & "\" & DeviceConfiguration.IPAddress & "_devconf.xml"
                SaveDeviceConfigurationToDisk(filename, DeviceConfiguration)
            End If
            ' SNMP monitoring implies availability monitoring. When it is on, availability is
            ' switched on in memory before the start check below, so such devices get an
            ' availability start attempt.
            If IsNothing(DeviceConfiguration.SNMPMonitoringEnable) = False Then
                If DeviceConfiguration.SNMPMonitoringEnable = True Then DeviceConfiguration.AvailabilityMonitorEnable = True
            End If
            If DeviceConfiguration.AvailabilityMonitorEnable = True Then
                If Not StartAvailabilityMonitor() Then
                    RaiseEvent WriteToErrorLog("LoadDeviceConfigurationFromDisk " & IPAddress, "Error when start AvailabilityMonitor")
                Else
                    RaiseEvent WriteToErrorLog("LoadDeviceConfigurationFromDisk " & IPAddress, "Start AvailabilityMonitor")
                End If
            End If

            ' Credential objects are re-resolved from ServerDBlog by ID, replacing whatever the
            ' XML held. This happens after the availability monitor start above and before SNMP
            ' statistics and discovery start.
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP_ID) Then
                DeviceConfiguration.CredentialSNMP = ServerDBlog.GetDeviceCredential(DeviceConfiguration.CredentialSNMP_ID)
            Else
                DeviceConfiguration.CredentialSNMP = Nothing
            End If

            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialTelnetSSH_ID) Then
                DeviceConfiguration.CredentialTelnetSSH = ServerDBlog.GetDeviceCredential(DeviceConfiguration.CredentialTelnetSSH_ID)
            Else
                DeviceConfiguration.CredentialTelnetSSH = Nothing
            End If

            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialVMware_ID) Then
                DeviceConfiguration.CredentialVMware = ServerDBlog.GetDeviceCredential(DeviceConfiguration.CredentialVMware_ID)
            Else
                DeviceConfiguration.CredentialVMware = Nothing
            End If
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWeb_ID) Then
                DeviceConfiguration.CredentialWeb = ServerDBlog.GetDeviceCredential(DeviceConfiguration.CredentialWeb_ID)
            Else
                DeviceConfiguration.CredentialWeb = Nothing
            End If
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialWMI_ID) Then
                DeviceConfiguration.CredentialWMI = ServerDBlog.GetDeviceCredential(DeviceConfiguration.CredentialWMI_ID)

            Else
                DeviceConfiguration.CredentialWMI = Nothing
            End If
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialRedfish_ID) Then
                DeviceConfiguration.CredentialRedfish = ServerDBlog.GetDeviceCredential(DeviceConfiguration.CredentialRedfish_ID)

            Else
                DeviceConfiguration.CredentialRedfish = Nothing
            End If
            ' SNMP monitors are loaded for the value INET_ATON returns for mIPAddress. A failure
            ' is only logged, and statistics are still started below.
            If Not getAllSNMPMonitors(INET_ATON(mIPAddress)) Then RaiseEvent WriteToErrorLog("StartSNMPStatistics ", "Failed to load SNMPMonitors")
            If DeviceConfiguration.StatisticsEnableSNMP = True Then
                If Not StartSNMPStatistics() Then
                    RaiseEvent WriteToErrorLog("LoadDeviceConfigurationFromDisk " & IPAddress, "Error when start snmpStatistics")
                End If
            End If

            ' At load, discovery needs both SNMPDiscoveryEnable and StatisticsEnableSNMP.
            ' UpdateDeviceConfiguration starts it on SNMPDiscoveryEnable alone.
            If DeviceConfiguration.SNMPDiscoveryEnable And DeviceConfiguration.StatisticsEnableSNMP Then
                If Not StartSNMPDiscovery() Then
                    RaiseEvent WriteToErrorLog("LoadDeviceConfigurationFromDisk " & IPAddress, "Error when start snmpDiscovery")
                End If
            End If
            ' A version of 0 is treated as unset and defaults to Ver2c in memory; the file is not
            ' rewritten for it.
            If IsNothing(DeviceConfiguration.SNMPVersion) Or DeviceConfiguration.SNMPVersion = 0 Then
                DeviceConfiguration.SNMPVersion = SNMPProtocolVersion.Ver2c
            End If


            ' The interface list read from XML is discarded and replaced by
            ' getAllSNMPInterfaces(). Its entries are then flagged RunFirstTime and added to
            ' snmpInterfaces, after StartSNMPStatistics has already run. If the list is Nothing,
            ' Count throws, and the empty Catch lets the load continue without interfaces.
            DeviceConfiguration.SNMPInterfaces = getAllSNMPInterfaces()

            ' Add the deviceconfig snmp interfaces to the interface list
            Try
                If DeviceConfiguration.SNMPInterfaces.Count > 0 Then
                    For Each tr As SNMP_InterfaceTraffic In DeviceConfiguration.SNMPInterfaces
                        tr.RunFirstTime = True
                        snmpInterfaces.Add(tr)
                    Next
                End If
            Catch ex As Exception
            End Try

            ' A maintenance schedule is re-armed only when the state is Maintenance, a schedule is
            ' set and its date is still ahead; if arming fails, maintenance mode is left. With a
            ' date already past, or no schedule, nothing is done and the state stays Maintenance.
            If DeviceConfiguration.State = DeviceState.Maintenance Then

                If DeviceConfiguration.MaintenanceScheduled Then
                    If DeviceConfiguration.MaintenanceScheduledDate > Date.Now Then
                        If Not StartMaintenanceSchedule(DeviceConfiguration.MaintenanceScheduledDate) Then
                            ExitMaintenanceMode("")
                        End If
                    End If

                End If
            End If
            mDeviceType = DeviceConfiguration.DeviceType

            ' Whatever status was saved in the file, the device starts as UnrelatedEvent, so a
            ' saved Available or Unreachable is not shown as the current state.
            DeviceConfiguration.Status = DeviceStatus.UnrelatedEvent

            RaiseEvent WriteToErrorLog("LoadDeviceConfigurationFromDisk " & IPAddress, "Stopped")
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("LoadDeviceConfigurationFromDisk " & IPAddress, ex.Message)
        End Try
    End Sub

End Class
