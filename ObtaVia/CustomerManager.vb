Imports NSWMI
Imports System.Net
Imports System.Net.Mail
Imports System.ServiceProcess

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements PelbeVel.ISyslogServerManager

    ''' <summary>
    ''' Raised only by BroadCastMessage below. Each handler attached through the interface receives
    ''' the message text.
    ''' </summary>
    Public Event MessageArrived As PelbeVel.MessageArrivedHandler Implements PelbeVel.ISyslogServerManager.MessageArrived


    ''' <summary>
    ''' Writes the message to the console, then raises MessageArrived. With no handler attached,
    ''' RaiseEvent does nothing, so the call still completes normally.
    ''' </summary>
    Public Sub BroadCastMessage(ByVal msg As String) Implements PelbeVel.ISyslogServerManager.BroadCastMessage
        Console.WriteLine("Will broadcast message: {0}", msg)
        RaiseEvent MessageArrived(msg)
    End Sub

    ''' <summary>
    ''' Prevent object from expiring
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function InitializeLifetimeService() As Object
        ' Return nothing to specify that no expiration is desired
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks that the name exists, loads the user row, then compares the stored name and password
    ''' with the given ones by string equality. Each decided outcome returns a UserCredential with a
    ''' status and a text, and writes a user audit event. Nothing comes back only when the lookup
    ''' data is missing or malformed, or when an exception is caught.
    ''' </summary>
    Public Function ServerLogin(ByVal Username As String, ByVal Password As String) As PelbeVel.UserCredential Implements PelbeVel.ISyslogServerManager.ServerLogin
        Try
            Dim tmpResult As PelbeVel.UserCredential
            ' Logged through the error channel at the start of every attempt, before the user is
            ' known.
            ServerDBlog.SendErrorMessage("Login in LoginServer Initiated", "LoginServe")

            tmpResult = New PelbeVel.UserCredential

            ' An unknown name goes straight to the UserNotFound branch at the end, without loading
            ' any row.
            If ServerDBlog.UsrMgmt_checkUserNameExist(Username) Then
                Dim tmpds As New PelbeVel.DataSetData

                tmpds = ServerDBlog.UsrMgmt_getUserByUsername(Username)
                ' A Nothing dataset skips every branch below and reaches the final Return Nothing.
                If Not IsNothing(tmpds) Then
                    ' Status False from the lookup means no row was found for the name. It is
                    ' reported with Visable audit severity.
                    If tmpds.Status = False Then
                        'Niet gevonden
                        tmpResult.Status = PelbeVel.UserCredentialsStatus.UserNotFound
                        tmpResult.StatusText = "User could not be found, please use the right username or contact the administrator"
                        CreateEvtelinUserAuditEvent(Username, tmpResult.StatusText, PelbeVel.SeverityTypes.Visable)
                        Return tmpResult
                    Else
                        ' These defaults stand in for DBNull columns. For example, a DBNull role
                        ' gives role 0, and a DBNull change-password column gives flag 0.
                        Dim tblUsername As String = ""
                        Dim tblPassword As String = ""
                        Dim tblRole As Integer = 0
                        Dim tblUserId As Integer
                        Dim tblChangePwd As Integer = 0
                        If Not IsNothing(tmpds.Data) Then
                            ' Exactly one table is required. Any other count leaves the nested Ifs
                            ' without a result and ends at the Return Nothing near the bottom.
                            If tmpds.Data.Tables.Count = 1 Then
                                ' Zero rows or more than one row skips this block and lands on the
                                ' "Usersettings not correct" result below.
                                If tmpds.Data.Tables(0).Rows.Count = 1 Then
                                    ' Columns are read by position: 0 user ID, 1 user name, 4
                                    ' role, 6 password and 8 the change-password flag. Changing
                                    ' the column order of the user lookup breaks these reads.
                                    Dim dr As DataRow = tmpds.Data.Tables(0).Rows(0)
                                    If Not IsNothing(dr) Then
                                        ' The ID is taken only when the name column is set. A
                                        ' DBNull name leaves the ID at its default, and the name
                                        ' comparison below then decides the outcome.
                                        If Not IsDBNull(dr.Item(1)) Then
                                            tblUsername = dr.Item(1)
                                            tblUserId = dr.Item(0)
                                        End If
                                        If Not IsDBNull(dr.Item(6)) Then
                                            tblPassword = dr.Item(6)
                                        End If
                                        If Not IsDBNull(dr.Item(4)) Then
                                            tblRole = dr.Item(4)
                                        End If
                                        If Not IsDBNull(dr.Item(8)) Then
                                            tblChangePwd = dr.Item(8)
                                        End If
                                        ' When the stored name differs from the given one, nothing
                                        ' is returned inside this block. Control drops to the
                                        ' "Usersettings not correct" result.
                                        If tblUsername.Equals(Username) Then

                                            If tblPassword.Equals(Password) Then
                                                tmpResult.Status = PelbeVel.UserCredentialsStatus.LoggedIn
                                                tmpResult.StatusText = "User Logged In"
                                                ' Each successful login gets a fresh GUID as its
                                                ' token. This method does not store it anywhere.
                                                tmpResult.UserToken = Guid.NewGuid.ToString
                                                tmpResult.Role = tblRole
                                                tmpResult.UserID = tblUserId
                                                ' Only the value 1 sets ChangePassword. Any other
                                                ' number, for example 0 or 2, leaves it False.
                                                If tblChangePwd = 1 Then
                                                    tmpResult.ChangePassword = True
                                                Else
                                                    tmpResult.ChangePassword = False
                                                End If
                                                CreateEvtelinUserAuditEvent(Username, tmpResult.StatusText, PelbeVel.SeverityTypes.Informational)
                                                Return tmpResult
                                            Else
                                                'wrong password
                                                tmpResult.Status = PelbeVel.UserCredentialsStatus.UserNotFound
                                                ' The wrong-password case uses the same UserNotFound
                                                ' status as an unknown user. It differs only in its
                                                ' text and its Warning audit severity.
                                                tmpResult.StatusText = "Password is not correct. Please try again or contact the administrator !"
                                                CreateEvtelinUserAuditEvent(Username, tmpResult.StatusText, PelbeVel.SeverityTypes.Warning)
                                                Return tmpResult
                                            End If
                                        End If
                                    Else

                                        tmpResult.Status = PelbeVel.UserCredentialsStatus.UserNotFound
                                        tmpResult.StatusText = "User could not be found, please use the right username or contact the administrator !"
                                        CreateEvtelinUserAuditEvent(Username, tmpResult.StatusText, PelbeVel.SeverityTypes.Warning)
                                        Return tmpResult
                                    End If
                                End If
                                ' Reached when the row count is not one, or when the stored name
                                ' does not match, since neither case returns inside the block
                                ' above.
                                tmpResult.Status = PelbeVel.UserCredentialsStatus.UserNotFound
                                tmpResult.StatusText = "Usersettings not correct, please contact the administrator"
                                CreateEvtelinUserAuditEvent(Username, tmpResult.StatusText, PelbeVel.SeverityTypes.Visable)
                                Return tmpResult
                            End If
                        End If
                    End If
                End If

            Else
                tmpResult.Status = PelbeVel.UserCredentialsStatus.UserNotFound
                tmpResult.StatusText = "User could not be found, please use the right usename or contact the administrator"
                CreateEvtelinUserAuditEvent(Username, tmpResult.StatusText, PelbeVel.SeverityTypes.Visable)
                Return tmpResult
            End If
            ' Reached when the dataset is Nothing, its Data is Nothing or the table count is not
            ' one. Callers must therefore handle Nothing as well as a credential.
            Return Nothing

        Catch ex As Exception
            ' Any exception is logged with its message and turned into Nothing, so the remote
            ' caller never receives the exception itself.
            ServerDBlog.SendErrorMessage("Error in LoginServer " & ex.Message.ToString, "LoginServer Error")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the syslog receiver's running byte and event totals at call time. The local server
    ''' name is upper-cased.
    ''' </summary>
    Public Function getServerStats() As PelbeVel.ServerStatsData Implements PelbeVel.ISyslogServerManager.getServerStats
        Try
            Dim tmpServerInfo As New PelbeVel.ServerStatsData
            tmpServerInfo.TotalBytesToday = AsyncSyslogServer.TotalByteCounts
            tmpServerInfo.TotalEventsToday = AsyncSyslogServer.TotalSyslogCounts
            tmpServerInfo.ServerName = UCase(LocalServername)
            Return tmpServerInfo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getServerInfo() As PelbeVel.ServerInfoData Implements PelbeVel.ISyslogServerManager.getServerInfo
        Try
            Dim tmpServerInfo As New PelbeVel.ServerInfoData
            ' Counts the entries in the host table, one host object per loaded device.
            tmpServerInfo.ActiveDevices = mHostObject.Count
            tmpServerInfo.RegistrationNr = ServerConfiguration.RegistrationNr
            ' Uptime is the difference between the recorded start time and now, as computed by
            ' getTimeDiff.
            tmpServerInfo.ServerUpTime = getTimeDiff(ServerStartTime, Date.Now)
            tmpServerInfo.ServerName = UCase(LocalServername)
            tmpServerInfo.DNSCacheCount = LocalDNSCache.Count
            ' The agent count comes from AgentService and is independent of ActiveDevices above.
            tmpServerInfo.ActiveAgents = AgentService.getAgentCount
            ' The Boolean debug flag is turned into the text "Enabled" or "Disabled".
            If ServerDBlog.DebugDBClass = True Then
                tmpServerInfo.DatabaseDebugState = "Enabled"
            ElseIf ServerDBlog.DebugDBClass = False Then
                tmpServerInfo.DatabaseDebugState = "Disabled"
            End If
            Return tmpServerInfo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function getServerConfiguration() As PelbeVel.ServerConfigurationClass Implements PelbeVel.ISyslogServerManager.getServerConfiguration
        Try
            Return ServerConfiguration
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes the new configuration to serverconfiguration.cfg in the application folder, then
    ''' applies it in memory. The disk result is what gets returned, but the in-memory switch
    ''' happens whatever that result says.
    ''' </summary>
    Public Function SaveServerConfiguration(Configuration As PelbeVel.ServerConfigurationClass) As PelbeVel.SettingsStatus Implements PelbeVel.ISyslogServerManager.SaveServerConfiguration
        Try
            Dim tmpresult As PelbeVel.SettingsStatus
            tmpresult = GlobalServerConfiguration.SaveServerConfigurationToDisk(AppPath & "\serverconfiguration.cfg", Configuration)
            ' From here on, every reader of ServerConfiguration sees the new object. The steps
            ' below push its values into the database logger, the mail alerter and the timers.
            ServerConfiguration = Configuration
            With ServerConfiguration
                ' Database credentials and the queue folder are refreshed before the timer
                ' intervals change, so later queued writes use the new connection settings.
                ServerDBlog.refreshDBConnectionCredentials(.DSN_Username,
                                                           .DSN_Password,
                                                           .DSN_Name,
                                                           .DSN_DatabaseName,
                                                           .DSN_DatabaseType)
                ServerDBlog.DBFileQueueFolder = .DefDBFileQueueFolder
            End With
            ' The SMTP server is applied only when a mail alerter already exists. Otherwise the
            ' value is saved but not applied by this call.
            If Not IsNothing(MailAlerter) Then
                MailAlerter.InitSMTPAlerter(ServerConfiguration.SMTPServer)
            End If
            dbFilelog.LogfileTimerInterval = ServerConfiguration.LogfileTimerInterval
            ServerDBlog.QueueTimerInterval = ServerConfiguration.DatabaseTimerInterval
            Return tmpresult
        Catch ex As Exception
            ' Steps that ran before the exception stay applied. The error is logged, and Nothing
            ' replaces the status.
            ServerDBlog.SendErrorMessage("Error in SaveServerConfiguration " & ex.Message.ToString, "SaveServerConfiguration Error")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a Hashtable whose keys and values are both host names.
    ''' </summary>
    Public Function getDevices() As PelbeVel.SyslogDevices Implements PelbeVel.ISyslogServerManager.getDevices
        Try
            Dim ele As DictionaryEntry
            Dim tmpdevices As New Hashtable

            Console.WriteLine("CustomerManager.getDevices): Called")

            If mHostObject.Count > 0 Then
                For Each ele In mHostObject
                    ' Assigning through the indexer overwrites any existing key. For example,
                    ' three hosts where two share a name yield two entries.
                    tmpdevices(ele.Value.hostname) = ele.Value.hostname
                Next
            Else
                ' An empty host table returns one placeholder entry rather than an empty set.
                ' Callers therefore cannot use a Count of zero to detect that no devices are
                ' loaded.
                tmpdevices.Add("No devices Loaded", "No Devices Loaded")
            End If
            Dim result As New PelbeVel.SyslogDevices
            Console.WriteLine("CustomerManager.getDevices")
            result.devices = tmpdevices
            Return result
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the settings of every host object. A failure on one device is logged and that
    ''' device is skipped, so the remaining devices still come back.
    ''' </summary>
    Public Function getDeviceSettingsCollection() As PelbeVel.DeviceSettingsCollection Implements PelbeVel.ISyslogServerManager.getDeviceSettingsCollection
        Dim DeviceSettingsColl As New PelbeVel.DeviceSettingsCollection
        Try
            If mHostObject.Count > 0 Then
                For Each ele As DictionaryEntry In mHostObject
                    Try
                        ' The entry value's ipaddress is read late-bound and used as the key to
                        ' look the host up again.
                        Dim tmpSettings As PelbeVel.DeviceSettings = mHostObject(ele.Value.ipaddress).getDeviceSettings
                        DeviceSettingsColl.Add(tmpSettings)
                    Catch exDevice As Exception
                        ServerDBlog.SendErrorMessage("Error in getDeviceSettingsCollection " & exDevice.Message.ToString, "getDeviceSettingsCollection Error")
                    End Try
                Next
            Else
            End If
            Return DeviceSettingsColl
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("Error in getDeviceSettingsCollection " & ex.Message.ToString, "getDeviceSettingsCollection Error")
            Return Nothing
        Finally
            ' Clearing the local in Finally does not affect the caller. The Return value was
            ' already taken, so the list still reaches them; the same holds in the filters below.
            DeviceSettingsColl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike getDeviceSettingsCollection, there is no per-device catch here. One host whose
    ''' settings throw makes the whole call return Nothing, and the network-agent, vendor, group and
    ''' OID filters below behave the same way.
    ''' </summary>
    Public Function getDeviceSettingsByDeviceType(DevType As PelbeVel.Devicetype) As List(Of PelbeVel.DeviceSettings) Implements PelbeVel.ISyslogServerManager.getDeviceSettingsByDeviceType
        Dim DeviceSettingsColl As New List(Of PelbeVel.DeviceSettings)
        Try
            If mHostObject.Count > 0 Then
                For Each ele As DictionaryEntry In mHostObject
                    Dim tmpSettings As PelbeVel.DeviceSettings = mHostObject(ele.Value.ipaddress).getDeviceSettings
                    ' DeviceType is stored as text, so the enum value is compared by its name.
                    If tmpSettings.DeviceType = DevType.ToString Then
                        DeviceSettingsColl.Add(tmpSettings)
                    End If
                Next
            Else
            End If
            Return DeviceSettingsColl
        Catch ex As Exception
            Return Nothing
        Finally
            DeviceSettingsColl = Nothing
        End Try
    End Function

    Public Function getDeviceSettingsByNetworkAgentID(NetworkAgentID As String) As List(Of PelbeVel.DeviceSettings) Implements PelbeVel.ISyslogServerManager.getDeviceSettingsByNetworkAgentID
        Dim DeviceSettingsColl As New List(Of PelbeVel.DeviceSettings)
        Try
            If mHostObject.Count > 0 Then
                For Each ele As DictionaryEntry In mHostObject
                    Dim tmpSettings As PelbeVel.DeviceSettings = mHostObject(ele.Value.ipaddress).getDeviceSettings
                    ' VB string equality treats Nothing and an empty string as equal. Passing
                    ' either one therefore also returns hosts that have no network agent ID.
                    If tmpSettings.NetworkAgentID = NetworkAgentID Then
                        DeviceSettingsColl.Add(tmpSettings)
                    End If
                Next
            Else
            End If
            Return DeviceSettingsColl
        Catch ex As Exception
            Return Nothing
        Finally
            DeviceSettingsColl = Nothing
        End Try
    End Function

    Public Function getDeviceSettingsByVendor(Vendor As String) As List(Of PelbeVel.DeviceSettings) Implements PelbeVel.ISyslogServerManager.getDeviceSettingsByVendor
        Dim DeviceSettingsColl As New List(Of PelbeVel.DeviceSettings)
        Try
            If mHostObject.Count > 0 Then
                For Each ele As DictionaryEntry In mHostObject
                    Dim tmpSettings As PelbeVel.DeviceSettings = mHostObject(ele.Value.ipaddress).getDeviceSettings
                    If tmpSettings.DeviceVendor = Vendor Then
                        DeviceSettingsColl.Add(tmpSettings)
                    End If
                Next
            Else
            End If
            Return DeviceSettingsColl
        Catch ex As Exception
            Return Nothing
        Finally
            DeviceSettingsColl = Nothing
        End Try
    End Function

    Public Function getDeviceSettingsByDeviceGroup(DeviceGroup As Integer) As List(Of PelbeVel.DeviceSettings) Implements PelbeVel.ISyslogServerManager.getDeviceSettingsByDeviceGroup
        Dim DeviceSettingsColl As New List(Of PelbeVel.DeviceSettings)
        Try
            If mHostObject.Count > 0 Then
                For Each ele As DictionaryEntry In mHostObject
                    Dim tmpSettings As PelbeVel.DeviceSettings = mHostObject(ele.Value.ipaddress).getDeviceSettings
                    If tmpSettings.DeviceGroup = DeviceGroup Then
                        DeviceSettingsColl.Add(tmpSettings)
                    End If
                Next
            Else
            End If
            Return DeviceSettingsColl
        Catch ex As Exception
            Return Nothing
        Finally
            DeviceSettingsColl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Matches by substring, not by equality or prefix. A DeviceOID appearing anywhere inside a
    ''' host's sysObjectID selects that host. An empty DeviceOID or an empty host table returns an
    ''' empty list rather than Nothing.
    ''' </summary>
    Public Function getDeviceSettingsByDeviceOID(DeviceOID As String) As List(Of PelbeVel.DeviceSettings) Implements PelbeVel.ISyslogServerManager.getDeviceSettingsByDeviceOID
        Dim DeviceSettingsColl As New List(Of PelbeVel.DeviceSettings)
        Try
            If mHostObject.Count > 0 Then
                If Not String.IsNullOrEmpty(DeviceOID) Then
                    For Each ele As DictionaryEntry In mHostObject
                        Dim tmpSettings As PelbeVel.DeviceSettings = mHostObject(ele.Value.ipaddress).getDeviceSettings
                        ' Hosts without a stored sysObjectID are skipped here, so Contains never
                        ' runs on Nothing.
                        If Not String.IsNullOrEmpty(tmpSettings.SNMP_SysObjectID) Then
                            If tmpSettings.SNMP_SysObjectID.Contains(DeviceOID) Then
                                DeviceSettingsColl.Add(tmpSettings)
                            End If
                        End If
                    Next

                End If
            End If
            Return DeviceSettingsColl
        Catch ex As Exception
            Return Nothing
        Finally
            DeviceSettingsColl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks the host up by its table key, the device address. An unknown key or any failure in the
    ''' member call returns Nothing.
    ''' </summary>
    Public Function getDeviceSettings(ByVal Device As String) As PelbeVel.DeviceSettings Implements PelbeVel.ISyslogServerManager.getDeviceSettings
        Try
            If Not mHostObject Is Nothing Then
                Return mHostObject.Item(Device).GetDeviceSettings
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Host objects are keyed by address, so this walks every entry and returns the first host
    ''' whose DeviceID matches. With no match the loop ends without a Return, which gives Nothing,
    ''' the same result as an exception.
    ''' </summary>
    Public Function getDeviceSettingsByDeviceID(DeviceID As String) As PelbeVel.DeviceSettings Implements PelbeVel.ISyslogServerManager.getDeviceSettingsByDeviceID
        Try
            Dim ele As DictionaryEntry
            For Each ele In mHostObject
                Dim host As SyslogHost
                ' The entry value is converted to SyslogHost. A value of another type throws, and
                ' the whole call then gives Nothing.
                host = ele.Value
                If host.DeviceID = DeviceID Then
                    Return (host.GetDeviceSettings)
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' An unknown device or any failure gives an empty string rather than Nothing.
    ''' </summary>
    Public Function getDeviceHostname(ByVal device As String) As String Implements PelbeVel.ISyslogServerManager.getDeviceHostname
        Try
            Return mHostObject.Item(device).hostname
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Returns the notification collection held by the server. Failures give Nothing.
    ''' </summary>
    Public Function getNotificationSettingsCollection() As PelbeVel.NotificationSettingsCollection Implements PelbeVel.ISyslogServerManager.getNotificationSettingsCollection
        Try
            Return NotificationCollection
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Failures are logged and give Nothing instead of an ActionResult.
    ''' </summary>
    Public Function CreateNotification(Notificaiton As PelbeVel.NotificationSettings) As PelbeVel.ActionResult Implements PelbeVel.ISyslogServerManager.CreateNotification
        Try
            Return AddNotificationInNotificationcollection(Notificaiton)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("Error in CreateNotification " & ex.Message.ToString, "CreateNotification Error")
            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Exceptions are swallowed without logging, and the function ends without a Return, so the
    ''' caller gets Nothing.
    ''' </summary>
    Public Function UpdateNotification(Notificaiton As PelbeVel.NotificationSettings) As PelbeVel.ActionResult Implements PelbeVel.ISyslogServerManager.UpdateNotification
        Try
            Return UpdateNotificationInNotificationCollection(Notificaiton)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Failures are logged and reported as False.
    ''' </summary>
    Public Function CreateEmailNotification(Enabled As Boolean, Description As String, MailFrom As String, MailTo As String, Subject As String, EMailBody As String) As Boolean Implements PelbeVel.ISyslogServerManager.CreateEmailNotification
        Try
            Return AddEmailNotification(Enabled, Description, MailFrom, MailTo, Subject, EMailBody)
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("Error in CreateEmailNotification " & ex.Message.ToString, "CreateEmailNotification Error")
            Return False

        End Try
    End Function


    ''' <summary>
    ''' There is no logging on failure. The function ends without a Return and yields False, the
    ''' Boolean default. UpdSMSNotification and UpdMailNotification below behave the same.
    ''' </summary>
    Public Function CreateSMSNotification(Enabled As Boolean, Description As String, UserID As String, Message As String) As Boolean Implements PelbeVel.ISyslogServerManager.CreateSMSNotification
        Try
            Return AddSMSNotification(Enabled, Description, UserID, Message)
        Catch ex As Exception

        End Try
    End Function


    Public Function UpdSMSNotification(NotificationID As String, Enabled As Boolean, Description As String, UserID As String, Message As String) As Boolean Implements PelbeVel.ISyslogServerManager.UpdSMSNotification
        Try
            Return UpdateSMSNotification(NotificationID, Enabled, Description, UserID, Message)
        Catch ex As Exception

        End Try
    End Function

    Public Function UpdMailNotification(NotificationID As String, Enabled As Boolean, Description As String, MailFrom As String, MailTo As String, Subject As String, EmailBody As String) As Boolean Implements PelbeVel.ISyslogServerManager.UpdMailNotification
        Try
            Return UpdateEmailNotification(NotificationID, Enabled, Description, MailFrom, MailTo, Subject, EmailBody)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' A caught exception leaves the function without a Return, so the caller gets Nothing rather
    ''' than a failed ActionResult.
    ''' </summary>
    Public Function TstSlackNotification(NotificationID As String, Message As String) As PelbeVel.ActionResult Implements PelbeVel.ISyslogServerManager.TstSlackNotification
        Try
            Return TestSlackNotification(NotificationID, Message)
        Catch ex As Exception

        End Try
    End Function
End Class
