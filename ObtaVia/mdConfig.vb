' Builds the server's runtime state at startup and keeps the device registry in step with it
' afterward. LoadServerConfiguration reads serverconfiguration.cfg from the program folder, fills
' empty settings with default folders, ports and values, creates missing folders and writes the
' result back. InitServerDB opens the logging database through ServerDBlog. LoadConfig then loads
' device types and the not-granted and granted host lists, and registers each granted host through
' AddDevice. LoadConfig and AddDevice call ServerDBlog, so InitServerDB is expected to run before
' them. Registered hosts live in mHostObject, keyed by IP address, and their events come back into
' DBErrorEvent, WriteToLogFile and DeviceIPChanged; DeviceIPChanged rewrites the granted list when
' a device's address changes.
Imports FGReport
Imports NSslackClient
Imports NSMSTeams

Module mdConfig
    ''' <summary>
    ''' Path of the file currently being read; LoadConfig and LoadDeviceTypes both overwrite it, so
    ''' its value depends on which of them ran last.
    ''' </summary>
    Private confPath As String

    Public ServerConfiguration As New PelbeVel.ServerConfigurationClass
    ''' <summary>
    ''' Live SyslogHost objects keyed by the device's IP address string; Hashtable.Add throws on a
    ''' repeated key, so an address can be registered only once until DeviceIPChanged removes it.
    ''' </summary>
    Public mHostObject As New Hashtable
    Public notGrantedHosts As New NotGrantedDeviceCollection
    ''' <summary>
    ''' Devices allowed to send logs, mirrored in grantedhosts.xml: LoadConfig fills it from the
    ''' file, and AddNewDeviceToServer and DeviceIPChanged save it back after changes.
    ''' </summary>
    Public GrantedHosts As New List(Of GrantedDeviceClass)

    Public dbFilelog As logging.LogFile

    Public DiskFileLog As logging.LogFile
    Public StartProg As New SyslogServerClass
    Public AsyncSyslogServer As AsyncServer
    ''' <summary>
    ''' Counts InitServerDB connection retries for the life of the process; nothing resets it, so
    ''' the five-retry limit is shared by all calls together.
    ''' </summary>
    Private dbretries As Integer

    Public Sub LoadServerConfiguration()
        Try
            'Add error handler
            AddHandler ServerError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
            AppPath = mPath.Location
            ' AppPath becomes the folder containing mPath.Location, and every default path below
            ' is built from it; for example, C:\Svc gives C:\Svc\errorlogs.
            AppPath = System.IO.Path.GetDirectoryName(AppPath)
            If CheckFileExist(AppPath & "\serverconfiguration.cfg") Then
                ' Without the file, ServerConfiguration keeps the values of a newly constructed
                ' object and the defaults below fill it in; the final save then creates the file.
                Call GlobalServerConfiguration.LoadServerConfigurationFromDisk(AppPath & "\serverconfiguration.cfg")
            End If
            ' Both identifiers are generated once and persisted by the saves below, so later
            ' starts reuse them rather than making a new GUID each time.
            If ServerConfiguration.ServerID = "" Then
                ServerConfiguration.ServerID = Guid.NewGuid.ToString
            End If
            If ServerConfiguration.RegistrationNr = "" Then
                ServerConfiguration.RegistrationNr = Guid.NewGuid.ToString
            End If
            If ServerConfiguration.DefErrorFileFolder = "" Then
                ServerConfiguration.DefErrorFileFolder = AppPath & "\errorlogs"
                CheckCreateFolder(AppPath & "\errorlogs")
            Else
                ' An error folder that is configured but missing falls back to AppPath\errorlogs
                ' instead of being created; the archive folder below follows the same rule, while
                ' the queue, monitor, user profile, report, baseline, agent and scan folders are
                ' created at their configured paths.
                If CheckFolder(ServerConfiguration.DefErrorFileFolder) = False Then
                    ServerConfiguration.DefErrorFileFolder = AppPath & "\errorlogs"
                    CheckCreateFolder(AppPath & "\errorlogs")

                End If
            End If
            If ServerConfiguration.DefDBFileQueueFolder = "" Then
                ServerConfiguration.DefDBFileQueueFolder = AppPath & "\DBFileQueue"
                CheckCreateFolder(AppPath & "\DBFileQueue")
            Else
                If CheckFolder(ServerConfiguration.DefDBFileQueueFolder) = False Then
                    CheckCreateFolder(ServerConfiguration.DefDBFileQueueFolder)
                End If
            End If
            If ServerConfiguration.DefArchiveFolder = "" Then
                ServerConfiguration.DefArchiveFolder = AppPath & "\archive"
                CheckCreateFolder(AppPath & "\archive")
            Else
                If CheckFolder(ServerConfiguration.DefArchiveFolder) = False Then
                    ServerConfiguration.DefArchiveFolder = AppPath & "\archive"
                    CheckCreateFolder(AppPath & "\archive")

                End If
            End If
            If String.IsNullOrEmpty(ServerConfiguration.DefMonitorDefinitionFolder) Then
                ServerConfiguration.DefMonitorDefinitionFolder = AppPath & "\MonitorDefinitions"
                CheckCreateFolder(AppPath & "\MonitorDefinitions")
            Else
                If CheckFolder(ServerConfiguration.DefMonitorDefinitionFolder) = False Then
                    CheckCreateFolder(ServerConfiguration.DefMonitorDefinitionFolder)
                End If
            End If
            ' The log, transfer, remote log, profile and policy folders are defaulted only when
            ' empty; a configured path for them is neither checked nor created here.
            If ServerConfiguration.DefLogFileFolder = "" Then
                ServerConfiguration.DefLogFileFolder = AppPath & "\logfiles"
                CheckCreateFolder(AppPath & "\logfiles")
            End If
            If ServerConfiguration.DefTransferFolder = "" Then
                ServerConfiguration.DefTransferFolder = AppPath & "\transferfiles"
                CheckCreateFolder(AppPath & "\transferfiles")
            End If
            If ServerConfiguration.DefRemoteLogFileFolder = "" Then
                ServerConfiguration.DefRemoteLogFileFolder = AppPath & "\remotelogfiles"
                CheckCreateFolder(AppPath & "\remotelogfiles")
            End If

            If ServerConfiguration.ProfilePath = "" Then
                ServerConfiguration.ProfilePath = AppPath & "\profiles"
                CheckCreateFolder(AppPath & "\profiles")
            End If

            If String.IsNullOrEmpty(ServerConfiguration.PolicyPath) Then
                ServerConfiguration.PolicyPath = AppPath & "\policies"
                CheckCreateFolder(AppPath & "\policies")
            End If

            If String.IsNullOrEmpty(ServerConfiguration.UserProfilePath) Then
                ServerConfiguration.UserProfilePath = AppPath & "\userprofiles"
                CheckCreateFolder(AppPath & "\userprofiles")
            Else
                If CheckFolder(ServerConfiguration.UserProfilePath) = False Then
                    CheckCreateFolder(ServerConfiguration.UserProfilePath)
                End If
            End If

            If String.IsNullOrEmpty(ServerConfiguration.DefReportPath) Then
                ServerConfiguration.DefReportPath = AppPath & "\reports"
                CheckCreateFolder(AppPath & "\reports")
            Else
                If CheckFolder(ServerConfiguration.DefReportPath) = False Then
                    CheckCreateFolder(ServerConfiguration.DefReportPath)
                End If
            End If

            If String.IsNullOrEmpty(ServerConfiguration.DefWindowsServicesBaselineFolder) Then
                ServerConfiguration.DefWindowsServicesBaselineFolder = AppPath & "\servicesbaselines"
                CheckCreateFolder(AppPath & "\servicesbaselines")
            Else
                If CheckFolder(ServerConfiguration.DefWindowsServicesBaselineFolder) = False Then
                    CheckCreateFolder(ServerConfiguration.DefWindowsServicesBaselineFolder)
                End If
            End If

            If String.IsNullOrEmpty(ServerConfiguration.DefWindowsAgentFolder) Then
                ServerConfiguration.DefWindowsAgentFolder = AppPath & "\WindowsAgentInstall"
                CheckCreateFolder(AppPath & "\WindowsAgentInstall")
            Else
                If CheckFolder(ServerConfiguration.DefWindowsAgentFolder) = False Then
                    CheckCreateFolder(ServerConfiguration.DefWindowsAgentFolder)
                End If
            End If

            If String.IsNullOrEmpty(ServerConfiguration.DefNetworkAgentFolder) Then
                ServerConfiguration.DefNetworkAgentFolder = AppPath & "\NetworkAgentInstall"
                CheckCreateFolder(AppPath & "\NetworkAgentInstall")
            Else
                If CheckFolder(ServerConfiguration.DefNetworkAgentFolder) = False Then
                    CheckCreateFolder(ServerConfiguration.DefNetworkAgentFolder)
                End If
            End If

            If String.IsNullOrEmpty(ServerConfiguration.DefNetworkScanFolder) Then
                ServerConfiguration.DefNetworkScanFolder = AppPath & "\Networkscan"
                CheckCreateFolder(AppPath & "\Networkscan")
            Else
                If CheckFolder(ServerConfiguration.DefNetworkScanFolder) = False Then
                    CheckCreateFolder(ServerConfiguration.DefNetworkScanFolder)
                End If
            End If

            ' An unset port takes the default and is stored back into the configuration; otherwise
            ' the stored value is copied into the global that the rest of the server reads. The
            ' command port below follows the same pattern.
            If ServerConfiguration.RemoteChannelPort = Nothing Then
                RemoteMgtPort = 3897
                ServerConfiguration.RemoteChannelPort = RemoteMgtPort
            Else
                RemoteMgtPort = ServerConfiguration.RemoteChannelPort
            End If
            If ServerConfiguration.ReomteCommandPort = Nothing Then
                RemotePort = 3898
                ServerConfiguration.ReomteCommandPort = RemotePort
            Else
                RemotePort = ServerConfiguration.ReomteCommandPort
            End If
            ' The syslog ports are kept as text. In Visual Basic, comparing a string with Nothing
            ' also matches an empty string, so either case takes the default; any other value is
            ' converted with CInt.
            If ServerConfiguration.TCPSyslogPort = Nothing Then
                defTCPSyslogPort = 1645
                ServerConfiguration.TCPSyslogPort = defTCPSyslogPort.ToString
            Else
                defTCPSyslogPort = CInt(ServerConfiguration.TCPSyslogPort)
            End If
            If ServerConfiguration.UDPSyslogPort = Nothing Then
                defUDPSyslogPort = 514
                ' 514 is the standard syslog UDP port. A non-numeric value stored here or in
                ' TCPSyslogPort makes CInt throw. The Catch then logs it and skips every default below
                ' and the final save.
                ServerConfiguration.UDPSyslogPort = defUDPSyslogPort.ToString
                ' This save, and the saves after each later default, write the file as soon as a
                ' value is filled in, so defaults reached before a later exception are still
                ' persisted.
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            Else
                defUDPSyslogPort = CInt(ServerConfiguration.UDPSyslogPort)
            End If


            ' A port of 0 counts as unset and is replaced by the default.
            If ServerConfiguration.SMSServerPort = 0 Then
                defSMSServerPort = 3896
                ServerConfiguration.SMSServerPort = defSMSServerPort
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            Else
                defSMSServerPort = ServerConfiguration.SMSServerPort

            End If

            If String.IsNullOrEmpty(ServerConfiguration.SMSServerIP) Then
                defSMSServerIP = "localhost"
                ServerConfiguration.SMSServerIP = defSMSServerIP
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            Else
                defSMSServerIP = ServerConfiguration.SMSServerIP

            End If


            If String.IsNullOrEmpty(ServerConfiguration.SMSServerType) Then
                defSMSServerType = "SMSNEOSEC"
                ServerConfiguration.SMSServerType = defSMSServerType
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            Else
                defSMSServerType = ServerConfiguration.SMSServerType

            End If

            ' Copied only after the folder defaults above, so these globals receive the defaulted
            ' path whenever the file left the setting empty.
            defServerLogfileFoler = ServerConfiguration.DefLogFileFolder
            defServerProfileFolder = ServerConfiguration.ProfilePath
            defServerErrorFileFolder = ServerConfiguration.DefErrorFileFolder
            defServerTransferFolder = ServerConfiguration.DefTransferFolder

            ' A database name that is unset or empty becomes logging and is saved straight away.
            If ServerConfiguration.DSN_DatabaseName = Nothing Then
                ServerConfiguration.DSN_DatabaseName = "logging"
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            End If

            ' A Local database type is not kept: it is switched to SQL and saved, so InitServerDB
            ' never receives Local.
            If ServerConfiguration.DSN_DatabaseType = PelbeVel.DatabaseType.Local Then
                ServerConfiguration.DSN_DatabaseType = PelbeVel.DatabaseType.SQL
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            End If

            If ServerConfiguration.DebugDBToFile = Nothing Then
                ServerConfiguration.DebugDBToFile = False
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            End If

            If String.IsNullOrEmpty(ServerConfiguration.DebugDBFilePath) Then
                ServerConfiguration.DebugDBFilePath = "dblogging.log"
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            End If

            If ServerConfiguration.getLocalIPDNS = Nothing Then
                ServerConfiguration.getLocalIPDNS = False
                Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)
            End If

            ' Sender addresses are replaced when they are unset or have zero length; IsNothing is
            ' checked first because reading Length on Nothing would throw.
            If IsNothing(ServerConfiguration.defFromAdministratorEmailAddress) Then
                ServerConfiguration.defFromAdministratorEmailAddress = "neosecadmin@domain.com"
            Else
                If ServerConfiguration.defFromAdministratorEmailAddress.Length = 0 Then
                    ServerConfiguration.defFromAdministratorEmailAddress = "neosecadmin@domain.com"
                End If
            End If

            If IsNothing(ServerConfiguration.defFromNotificationEmailAddress) Then
                ServerConfiguration.defFromNotificationEmailAddress = "neosecalert@domain.com"
            Else
                If ServerConfiguration.defFromNotificationEmailAddress.Length = 0 Then
                    ServerConfiguration.defFromNotificationEmailAddress = "neosecalert@domain.com"
                End If
            End If

            If IsNothing(ServerConfiguration.defFromReporterEmailAddress) Then
                ServerConfiguration.defFromReporterEmailAddress = "neosecreport@domain.com"
            Else
                If ServerConfiguration.defFromReporterEmailAddress.Length = 0 Then
                    ServerConfiguration.defFromReporterEmailAddress = "neosecreport@domain.com"
                End If
            End If

            ' Notification settings come from their own XML file and are loaded only when that
            ' file exists; a missing file is skipped without any log entry.
            If CheckFileExist(AppPath & "\notificationsettings.xml") Then
                Call LoadNotificationSettingsFromDisk(AppPath & "\notificationsettings.xml")
            End If

            ' The default web site is replaced the same way as the sender addresses: when it is
            ' unset or zero length.
            If IsNothing(ServerConfiguration.DefaultWebSite) Then
                ServerConfiguration.DefaultWebSite = "blog.example"
            Else
                If ServerConfiguration.DefaultWebSite.Length = 0 Then
                    ServerConfiguration.DefaultWebSite = "blog.example"
                End If
            End If
            ' If the interval is a plain number, IsNothing is False for it and the inner
            ' comparison does the work, turning 0 into 5000; the database interval below gets 2000
            ' the same way.
            If IsNothing(ServerConfiguration.LogfileTimerInterval) Then
                ServerConfiguration.LogfileTimerInterval = 5000
            Else
                If ServerConfiguration.LogfileTimerInterval = Nothing Then
                    ServerConfiguration.LogfileTimerInterval = 5000
                End If
            End If

            If IsNothing(ServerConfiguration.DatabaseTimerInterval) Then
                ServerConfiguration.DatabaseTimerInterval = 2000
            Else
                If ServerConfiguration.DatabaseTimerInterval = Nothing Then
                    ServerConfiguration.DatabaseTimerInterval = 2000
                End If
            End If
            If IsNothing(ServerConfiguration.DebugAgentCommunication) Then
                ServerConfiguration.DebugAgentCommunication = False
            End If
            If IsNothing(ServerConfiguration.DebugAgentWindowsEventLogCommunication) Then
                ServerConfiguration.DebugAgentWindowsEventLogCommunication = False
            End If
            ' Writes back everything filled in above, including the generated IDs, folder paths
            ' and ports, so the next start reads the completed configuration.
            Call GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", ServerConfiguration)

        Catch ex As Exception
            ' A failure at any step skips the remaining defaults and the final save; the settings
            ' keep whatever was filled in before the exception, and only the event log records it.
            DebugEventlog.WriteEntry("Error in Loading Server Configuration " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Relies on AppPath and the SMTP server set by LoadServerConfiguration, and on ServerDBlog for
    ''' device types and for the database checks in AddDevice.
    ''' </summary>
    Public Sub LoadConfig()
        Dim Hostname As String
        Dim DeviceType As String
        Dim IpAddress As String
        Dim deviceid As String
        Try
            'Init mail Alerter
            MailAlerter.InitSMTPAlerter(ServerConfiguration.SMTPServer)
            DebugEventlog.WriteEntry("Mail Alerter Enabled", EventLogEntryType.Information)

            ' Device types come from the database, with devicetypes.dat as the fallback when the
            ' database returns none.
            Call LoadDeviceTypesFromDB()
            Call LoadNotGrantedHosts(AppPath & "\notgranted.xml")
            If Not System.IO.File.Exists(AppPath & "\" & "serverconfiguration.cfg") Then
            Else

            End If

            confPath = AppPath & "\" & "grantedhosts.xml"

            If Not System.IO.File.Exists(confPath) Then
                'Cannot find file logging
                DebugEventlog.WriteEntry("Cannot find path: " & confPath, EventLogEntryType.Error)
            Else
                ' Assume File exists
                'read the hosts and add hostnames
                LoadGrantedHosts(AppPath & "\grantedhosts.xml")
                If Not IsNothing(GrantedHosts) Then
                    DebugEventlog.WriteEntry("GrantedHosts loaded " & GrantedHosts.Count, EventLogEntryType.Information)
                Else
                    DebugEventlog.WriteEntry("GrantedHosts could not be loaded ", EventLogEntryType.Error)
                End If

                If GrantedHosts.Count > 0 Then
                    ' Each entry is registered with its stored deviceID, so that AddDevice can
                    ' reuse that ID for a device already in the database instead of generating a
                    ' new one; an entry that is Nothing is logged and skipped.
                    For Each m_GrantedDevice As GrantedDeviceClass In GrantedHosts
                        If Not IsNothing(m_GrantedDevice) Then
                            IpAddress = m_GrantedDevice.IPAddress
                            Hostname = m_GrantedDevice.Hostname
                            DeviceType = m_GrantedDevice.DeviceType
                            deviceid = m_GrantedDevice.deviceID
                            Call AddDevice(IpAddress, deviceid)
                        Else
                            DebugEventlog.WriteEntry("Error in Reading Config Files, device data isNothing", EventLogEntryType.Error)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' AddDevice handles its own exceptions, so this catch covers the mail alerter and the
            ' loading of the lists; a failure there leaves any hosts not yet registered
            ' unregistered.
            DebugEventlog.WriteEntry("Error in Reading Config Files" & ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    Public Sub InitServerDB()
        Try

            ' The database is opened only when both a username and a DSN name are configured; the
            ' file queue folder is assigned whether or not InitDB succeeds.
            If ServerConfiguration.DSN_Username <> "" And ServerConfiguration.DSN_Name <> "" Then
                ServerDBlog = New logging.LogDB(ServerConfiguration.DatabaseTimerInterval)
                ServerDBlog.CommandTimeout = ServerConfiguration.DSN_CommandTimeout
                AddHandler ServerDBlog.LogDBError, AddressOf ServerDBLogErrorHandler.ServerDBLog_ErrorHandler
                If ServerDBlog.InitDB(ServerConfiguration.DSN_Username, ServerConfiguration.DSN_Password, ServerConfiguration.DSN_Name, ServerConfiguration.DSN_DatabaseName, ServerConfiguration.DSN_DatabaseType, ServerConfiguration.ServerID) = False Then
                    'Error connecting to SQL
                    DebugEventlog.WriteEntry("Error When Connecting to the Database")
                    ServerDBlog.DBFileQueueFolder = ServerConfiguration.DefDBFileQueueFolder
                    LocalDBAvailable = False
                Else
                    LocalDBAvailable = True
                    ServerDBlog.DBFileQueueFolder = ServerConfiguration.DefDBFileQueueFolder
                    ' The stats and write threads start only after InitDB succeeds, and
                    ' DebugDBClass is set after both have started.
                    ServerDBlog.StartDBStatsThread()
                    ServerDBlog.StartDBWriteThread()
                    ServerDBlog.DebugDBClass = ServerConfiguration.DebugDB
                End If
            End If
            If LocalDBAvailable = False Then
                ' Each failed attempt sleeps 10 seconds and calls InitServerDB again on the same
                ' thread. With the counter starting at 0, this gives five retries, six attempts in
                ' all and up to 50 seconds of blocking before the final error message.
                If dbretries < 5 Then
                    dbretries = dbretries + 1
                    ServerDBlog.SendErrorMessage("InitServerDB", "Waiting to retry database login, " & dbretries & " times")
                    Threading.Thread.Sleep(10000)
                    InitServerDB()

                Else
                    ServerDBlog.SendErrorMessage("InitServerDB", "Failed to connect to database, have tried " & dbretries & " times")
                    Exit Sub

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Registers one host by IP address, loads its stored device and event configuration, then
    ''' either creates its database row or updates the row's settings.
    ''' </summary>
    Public Sub AddDevice(mIpAddress As String, Optional deviceid As String = "")
        Dim devtype As Integer

        Try
            Dim th As New SyslogHost(mIpAddress)

            th.IPAddress = mIpAddress
            th.Hostname = mIpAddress
            ' The host enters mHostObject before its configuration loads, so an exception in a
            ' later step leaves it registered but without the event handlers attached at the end.
            mHostObject.Add(mIpAddress, th)
            th.LoadDeviceConfiguration()

            th.LoadEventConfiguration()
            th.CheckForMonitorEventActionMapping()
            th.CheckForAlertID()
            If ServerDBlog.checkIfDeviceExist(mIpAddress) = False Then
                ' Maps the host's device type text to the numeric code stored in the database; a
                ' type not listed leaves devtype at 0, the same code as the first case.
                Select Case th.DeviceType
                    Case "PIX"
                        devtype = 0
                    Case "CISCOVPN"
                        devtype = 1
                    Case "CISCOACS"
                        devtype = 2
                    Case "IOSSWITCH"
                        devtype = 3
                    Case "IOSROUTER"
                        devtype = 4
                    Case "SNORT"
                        devtype = 5
                    Case "STDSYSLOG"
                        devtype = 6
                    Case Is = "CISCOFTD"
                        devtype = 25
                    Case Is = "EVTELIN"
                        devtype = 255
                End Select
                ' For a device the database does not yet have, the deviceid argument is not used:
                ' the ID comes from the loaded configuration or, if that is empty, from
                ' getAlertGuid.
                If String.IsNullOrEmpty(th.DeviceID) Then th.DeviceID = getAlertGuid.ToString
                th.Active = True
                th.State = PelbeVel.DeviceState.Active
                ServerDBlog.CreateDevice(th.DeviceID, th.IPAddress, th.Hostname, devtype, th.State, th.DeviceGroup, th.Description)
            Else
                ' For a known device, the ID is taken from the loaded configuration first, then
                ' from the deviceid argument, then from getAlertGuid; for example, an empty loaded
                ' ID with deviceid "abc" gives "abc".
                If String.IsNullOrEmpty(th.DeviceID) Then
                    If String.IsNullOrEmpty(deviceid) = True Then
                        th.DeviceID = getAlertGuid.ToString
                    Else
                        th.DeviceID = deviceid
                    End If
                End If
                ServerDBlog.UpdateDeviceSettings(th.IPAddress, th.DeviceConfiguration)
            End If
            ' These four handlers route the host's database writes, notifications, log lines and
            ' address changes back to handlers outside the host.
            AddHandler th.DBwrEvent, AddressOf DBErrorEvent
            AddHandler th.AlertByNotification, AddressOf AlertByNotification
            AddHandler th.WriteToLog, AddressOf WriteToLogFile
            AddHandler th.DeviceIPChanged, AddressOf DeviceIPChanged

        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("mdConfig.AddDevice", "Error om Adddevice " & ex.Message.ToString)
        End Try
    End Sub

    Public Sub AddNewDeviceToServer(mIpAddress As String, Optional HostName As String = "")

        Try
            ' A new host archives its log file and saves syslog to file by default. A duplicate IP
            ' throws on Add, and the Catch logs it.
            Dim th As New SyslogHost(mIpAddress)

            If HostName = "" Then
                th.Hostname = mIpAddress
            Else
                th.Hostname = HostName
            End If
            th.IPAddress = mIpAddress
            ' FindLast returns Nothing when no granted entry has this IP, and reading deviceID
            ' then throws, so the caller must add the entry to GrantedHosts before calling; when
            ' entries repeat, the last one wins.
            th.DeviceID = GrantedHosts.FindLast(Function(g) g.IPAddress = mIpAddress).deviceID
            mHostObject.Add(mIpAddress, th)

            th.DeviceConfiguration.ArchiveLogfile = True
            th.DeviceConfiguration.SaveSyslogToFile = True

            AddHandler th.DBwrEvent, AddressOf DBErrorEvent
            AddHandler th.AlertByNotification, AddressOf AlertByNotification
            AddHandler th.WriteToLog, AddressOf WriteToLogFile
            AddHandler th.DeviceIPChanged, AddressOf DeviceIPChanged
            ' The granted list is saved before the forced archive and save-to-file settings are
            ' pushed into the host's configuration.
            Call SaveGrantedHostsList(AppPath & "\grantedhosts.xml", GrantedHosts)
            th.UpdateDeviceConfiguration(th.DeviceConfiguration)
            DebugEventlog.WriteEntry("Adding New Host " & mIpAddress, EventLogEntryType.Information)

        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("mdConfig.AddNewDeviceToServer", "Error in AddNewDeviceToServer " & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' File fallback for device types, used when the database returns no collection.
    ''' </summary>
    Public Sub LoadDeviceTypes()
        Dim datarad As String
        Dim dtread() As String
        Dim _deviceType As String
        Dim _description As String
        Dim path As String
        Dim devicetypes As PelbeVel.mDeviceTypes
        Try
            path = AppPath
            confPath = AppPath & "\" & "devicetypes.dat"

            If Not System.IO.File.Exists(confPath) Then
                'Cannot find file logging
                DebugEventlog.WriteEntry("Cannot find the file: " & confPath, EventLogEntryType.Error)
            Else
                Using objFile As System.IO.StreamReader = System.IO.File.OpenText(confPath)
                datarad = objFile.ReadLine()

                ' ReadLine returns Nothing at end of file, and comparing a string with Nothing
                ' also matches an empty string, so a blank line ends the loop as well.
                Do Until datarad = Nothing
                    ' Each line is split on commas and double quotes are stripped from the first
                    ' two fields: "FW","Firewall" gives type FW and description Firewall. A line
                    ' without a comma throws on dtread(1), which ends the load and keeps the types
                    ' already read.
                    dtread = Split(datarad, ",")
                    _deviceType = Replace(dtread(0).ToString, Chr(34), "")
                    _description = Replace(dtread(1).ToString, Chr(34), "")
                    devicetypes = New PelbeVel.mDeviceTypes
                    devicetypes.DeviceType = _deviceType
                    devicetypes.Description = _description
                    ' Appends to DeviceTypeCollection as it stands, so these types join any
                    ' entries already in it.
                    DeviceTypeCollection.Add(devicetypes)
                    datarad = objFile.ReadLine()
                    DebugEventlog.WriteEntry("Adding New DeviceType " & _deviceType, EventLogEntryType.Information)
                Loop
                End Using
            End If
        Catch ex As Exception
        End Try

    End Sub

    Public Sub LoadDeviceTypesFromDB()
        Try
            ' The database result replaces the collection outright; only a Nothing result falls
            ' back to the file, while an empty collection is kept as it is.
            DeviceTypeCollection = ServerDBlog.GetAllDeviceTypes
            If IsNothing(DeviceTypeCollection) = True Then
                Call LoadDeviceTypes()

            End If
        Catch
            DebugEventlog.WriteEntry("Could not Add DeviceTypes ", EventLogEntryType.Error)
        End Try
    End Sub

    Public Function LoadUserProfileFromDisk(Username As String) As PelbeVel.UserProfile
        Dim reader As System.Xml.Serialization.XmlSerializer
        Try
            reader = New System.Xml.Serialization.XmlSerializer(GetType(PelbeVel.UserProfile))
            ' Each user's profile is stored as <Username>.xml in the user profile folder, the same
            ' path that SaveUserProfileToDisk writes.
            Dim ProfilePath As String = ServerConfiguration.UserProfilePath & "\" & Username & ".xml"

            If System.IO.File.Exists(ProfilePath) = True Then
                ' Opened with ReadWrite sharing, so loading does not fail merely because another
                ' handle has the file open for reading or writing.
                Using fs As New System.IO.FileStream(ProfilePath, System.IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
                    Dim retProfile As PelbeVel.UserProfile = reader.Deserialize(fs)
                    LoadUserProfileFromDisk = retProfile
                End Using
            Else
                ' A missing file and a failed deserialization both return Nothing, so callers
                ' cannot tell the two cases apart from the return value.
                LoadUserProfileFromDisk = Nothing
            End If
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("LoadUserProfileToDisk", ex.Message)
            LoadUserProfileFromDisk = Nothing
            Exit Function
        Finally
            reader = Nothing
        End Try
    End Function

    Public Function SaveUserProfileToDisk(ByRef Username As String, ByVal LocalUserProfile As PelbeVel.UserProfile) As Boolean
        Dim writer As New System.Xml.Serialization.XmlSerializer(GetType(PelbeVel.UserProfile))
        Try

            ' FileMode.Create replaces any existing file, so each save writes the whole profile
            ' afresh; the function returns True on success and False after logging a failure.
            Dim ProfilePath As String = ServerConfiguration.UserProfilePath & "\" & Username & ".xml"
            ' Create a FileStream to write with.
            Using file As New System.IO.FileStream(ProfilePath, System.IO.FileMode.Create)
                ' Serialize the object
                writer.Serialize(file, LocalUserProfile)
            End Using
            writer = Nothing
            SaveUserProfileToDisk = True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SaveUserProfileToDisk", ex.Message)
            SaveUserProfileToDisk = False
            Exit Function
        Finally
            writer = Nothing
        End Try
    End Function

    Public Sub DBErrorEvent(ByVal inUtcTime As Long, ByVal indevice As String, ByVal inseverity As String, ByVal infacility As String, ByVal logmessagetype As String, ByVal inevent As String, ByVal inDeviceType As String, ByVal inEventCount As Long)
        Try
            ' Forwards a host's DBwrEvent to the event log table. Only the event text passes
            ' through CheckSQLStr, the last two fields are left empty, and any failure is
            ' swallowed.
            ServerDBlog.WriteEventLog(inUtcTime, indevice, inseverity, infacility, logmessagetype, CheckSQLStr(inevent), inDeviceType, inEventCount, "", "")

        Catch ex As Exception

        End Try
    End Sub

    Public Sub DeviceIPChanged(ByVal OldIP As String, DeviceConfiguration As PelbeVel.DeviceSettings)
        Dim id As String = OldIP
        Try
            ' ToList copies the matches first, so entries can be removed from GrantedHosts without
            ' altering the sequence being iterated.
            Dim grantedDelete = (From g In GrantedHosts Where g.IPAddress = id).ToList
            If grantedDelete.Count > 0 Then
                For Each m_Granted As GrantedDeviceClass In grantedDelete
                    If m_Granted.IPAddress = id Then
                        GrantedHosts.Remove(m_Granted)
                    End If
                Next
            End If
            ' Hashtable.Remove does nothing when the key is missing, so an address that was never
            ' registered causes no error here.
            mHostObject.Remove(id)
            ' The replacement entry keeps the device ID and host name from the new configuration
            ' with the new IP, and it is saved before the old address's alert mappings are
            ' deleted.
            Dim m_CurrentTempDevice As New GrantedDeviceClass
            m_CurrentTempDevice.deviceID = DeviceConfiguration.DeviceID
            m_CurrentTempDevice.Hostname = DeviceConfiguration.HostName
            m_CurrentTempDevice.IPAddress = DeviceConfiguration.IPAddress

            GrantedHosts.Add(m_CurrentTempDevice)
            Call SaveGrantedHostsList(AppPath & "\grantedhosts.xml", GrantedHosts)
            Call DelAlertEventMappingByDevice(id)
            ' Re-registers the device under its new address; no deviceid is passed, so AddDevice
            ' takes the ID from the loaded configuration or from getAlertGuid.
            AddDevice(DeviceConfiguration.IPAddress)
        Catch ex As Exception

        End Try

    End Sub

    Public Sub WriteToLogFile(ByVal Logdata As PelbeVel.LogFileQueueData)
        Try
            ' Queues the entry on dbFilelog; any exception, including one from an unset dbFilelog,
            ' is swallowed here and does not reach the host that raised WriteToLog.
            dbFilelog.PutToLogQueue(Logdata)
        Catch ex As Exception

        End Try
    End Sub
End Module
