Option Explicit On
Imports PelbeVel
Imports FGAlerter
''' <summary>
''' Manages notification entries held in the global NotificationCollection, saves them to
''' notificationsettings.xml, and sends alerts by e-mail, SMS, Slack and MS Teams. Each channel
''' keeps its parameters as a positional ArrayList in Notification_Settings, and the sending methods
''' read them by index, so the index layout noted at each method is a contract between the
''' add/update and send paths.
''' </summary>
Module mdNotifications

    ''' <summary>
    ''' Creates a new e-mail notification and saves it. The arguments are stored by position in an
    ''' ArrayList as sender, recipient, subject template and body template (indexes 0 to 3).
    ''' SendMailNotification reads those same indexes, so the order here must not change.
    ''' </summary>
    Public Function AddEmailNotification(ByVal Enabled As Boolean, ByVal Description As String, ByVal MailFrom As String,
                                         ByVal MailTo As String, ByVal Subject As String, ByVal EmailBody As String) As Boolean
        Try
            Dim NotificationSettings As New NotificationSettings
            NotificationSettings.Enabled = Enabled
            ' A fresh ID comes from getAlertGuid, so each call adds a separate entry and callers
            ' cannot choose the ID here.
            NotificationSettings.NotificationID = getAlertGuid.ToString
            NotificationSettings.Notification_Type = NotificationType.Email
            NotificationSettings.Description = Description
            Dim NotificationParams As New ArrayList
            NotificationParams.Add(MailFrom)
            NotificationParams.Add(MailTo)
            NotificationParams.Add(Subject)
            NotificationParams.Add(EmailBody)
            NotificationSettings.Notification_Settings = NotificationParams
            ' The collection changes in memory before the file is written. If
            ' SaveNotificationSettings throws, the new entry stays in memory but is missing from
            ' notificationsettings.xml until the next successful save.
            NotificationCollection.Add(NotificationSettings)
            ' SaveNotificationSettings rewrites the whole collection to disk and rethrows on
            ' failure, which lands in the Catch below. With no Return there, the function ends
            ' with Boolean's default value, False.
            SaveNotificationSettings()
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Replaces an existing e-mail notification as a whole. Every field, including both templates,
    ''' is rebuilt from the arguments, so callers must pass the current values for anything they do
    ''' not mean to change.
    ''' </summary>
    Public Function UpdateEmailNotification(ByVal NotificationID As String, ByVal Enabled As Boolean, ByVal Description As String, ByVal MailFrom As String,
                                         ByVal MailTo As String, ByVal Subject As String, ByVal EmailBody As String) As Boolean
        Try
            Dim NotificationSettings As New NotificationSettings
            NotificationSettings.Enabled = Enabled
            NotificationSettings.NotificationID = NotificationID
            NotificationSettings.Notification_Type = NotificationType.Email
            NotificationSettings.Description = Description
            ' Same positional layout as AddEmailNotification: 0 sender, 1 recipient, 2 subject, 3
            ' body.
            Dim NotificationParams As New ArrayList
            NotificationParams.Add(MailFrom)
            NotificationParams.Add(MailTo)
            NotificationParams.Add(Subject)
            NotificationParams.Add(EmailBody)
            NotificationSettings.Notification_Settings = NotificationParams
            ' An unknown ID returns False before anything is saved, so this method never creates
            ' entries; AddEmailNotification does that.
            If NotificationCollection.Contains(NotificationID) Then
                NotificationCollection.Save(NotificationSettings)
            Else
                Return False
            End If
            SaveNotificationSettings()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Creates an SMS notification whose settings list holds a user name at index 0 and the message
    ''' template at index 1. No phone number is stored; SendAlertBYSMS looks up the user's mobile
    ''' number from index 0 at send time.
    ''' </summary>
    Public Function AddSMSNotification(ByVal Enabled As Boolean, ByVal Description As String, ByVal UserID As String,
                                        ByVal Message As String) As Boolean
        Try
            Dim NotificationSettings As New NotificationSettings
            NotificationSettings.Enabled = Enabled
            NotificationSettings.NotificationID = getAlertGuid.ToString
            NotificationSettings.Notification_Type = NotificationType.SMS
            NotificationSettings.Description = Description
            Dim NotificationParams As New ArrayList
            NotificationParams.Add(UserID)
            NotificationParams.Add(Message)
            NotificationSettings.Notification_Settings = NotificationParams
            ' As in AddEmailNotification, the in-memory add comes before the file write, and an
            ' exception from either ends in the default False.
            NotificationCollection.Add(NotificationSettings)
            SaveNotificationSettings()
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the SMS entry for an existing ID from the arguments and saves it. An unknown ID
    ''' returns False and leaves both memory and file untouched.
    ''' </summary>
    Public Function UpdateSMSNotification(ByVal NotificationID As String, ByVal Enabled As Boolean, ByVal Description As String, ByVal UserID As String,
                                        ByVal Message As String) As Boolean
        Try
            Dim NotificationSettings As New NotificationSettings
            NotificationSettings.Enabled = Enabled
            NotificationSettings.NotificationID = NotificationID
            NotificationSettings.Notification_Type = NotificationType.SMS
            NotificationSettings.Description = Description
            Dim NotificationParams As New ArrayList
            NotificationParams.Add(UserID)
            NotificationParams.Add(Message)
            NotificationSettings.Notification_Settings = NotificationParams
            If NotificationCollection.Contains(NotificationID) Then
                NotificationCollection.Save(NotificationSettings)
            Else
                Return False
            End If
            SaveNotificationSettings()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores a caller-built NotificationSettings over the existing entry with the same
    ''' NotificationID, then saves it. The ActionResult carries a readable outcome text built from
    ''' the notification's Description.
    ''' </summary>
    Public Function UpdateNotificationInNotificationCollection(ByVal Notification As NotificationSettings) As ActionResult
        Dim CustomLog As New ActionResult
        Try
            If Not IsNothing(Notification) Then
                ' Matching is by NotificationID only, so the passed object may change any other
                ' field, including its type and settings list.
                If NotificationCollection.Contains(Notification.NotificationID) Then
                    NotificationCollection.Save(Notification)
                    SaveNotificationSettings()
                    CustomLog.Status = True
                    CustomLog.StatusText = "Notification " & Notification.Description & " updated Successfully"
                    Return CustomLog
                Else
                    CustomLog.Status = False
                    ' For a missing ID nothing is saved and Status is False, so the caller can
                    ' tell a no-op from a write.
                    CustomLog.StatusText = "Notification " & Notification.Description & " could not be updated, it does not exist."
                    Return CustomLog
                End If
            End If
        Catch ex As Exception
            CustomLog.Status = False
            ' Reached when the save or a collection call throws; the exception message is appended
            ' to the status text.
            CustomLog.StatusText = "Error in UpdateNotification " & ex.Message.ToString
            Return CustomLog
        End Try
    End Function

    ''' <summary>
    ''' Adds a caller-built notification as given and keeps its NotificationID, whereas
    ''' AddEmailNotification and AddSMSNotification generate one. This is the path for types such as
    ''' Slack and MS Teams, which have no dedicated add method in this module.
    ''' </summary>
    Public Function AddNotificationInNotificationcollection(ByVal Notification As NotificationSettings) As ActionResult
        Dim CustomLog As New ActionResult
        Try
            If Not IsNothing(Notification) Then
                ' Duplicate IDs are rejected: an existing NotificationID yields Status False and
                ' changes nothing.
                If Not NotificationCollection.Contains(Notification.NotificationID) Then
                    NotificationCollection.Add(Notification)
                    SaveNotificationSettings()
                    CustomLog.Status = True
                    CustomLog.StatusText = "Notifiation " & Notification.Description & " added Successfully"
                    Return CustomLog
                Else
                    CustomLog.Status = False
                    CustomLog.StatusText = "Notification " & Notification.Description & " could not be added, notification already exist."
                    Return CustomLog
                End If
            End If
        Catch ex As Exception
            CustomLog.Status = False
            CustomLog.StatusText = "Error in AddNotification " & ex.Message.ToString
            Return CustomLog
        End Try
    End Function


    Public Function TestEmailNotification(ByVal NotificationID As String) As Boolean
        Try

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes by ID and writes the file only when the collection reports a removal, so removing an
    ''' unknown ID returns False without touching the disk.
    ''' </summary>
    Public Function RemoveNotification(ByVal NotificationID As String) As Boolean
        Try
            If NotificationCollection.Remove(NotificationID) Then
                SaveNotificationSettings()
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' A save failure rethrown by SaveNotificationSettings ends here as False, even though
            ' the entry is already gone from memory.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Entry point for firing one configured notification for an event. It looks the notification
    ''' up by ID, stops when either the notification or the event's device is disabled, then
    ''' dispatches on Notification_Type to the matching sender. Errors are logged and never raised
    ''' to the caller.
    ''' </summary>
    Public Sub AlertByNotification(ByVal NotificationID As String, ByVal Eventdata As String, ByVal EventReturn As LogMessageEventReturn, ByVal Severity As SeverityTypes)
        Try
            Dim Notification As New NotificationSettings
            ' An unknown ID is ignored silently, with nothing logged.
            If NotificationCollection.Contains(NotificationID) Then
                ' Find runs only after Contains has confirmed the ID.
                Notification = NotificationCollection.Find(NotificationID)
                If Not Notification.Enabled Then Return
                ' The device is found in mHostObject by the event's DeviceIPAddress. If that
                ' lookup throws, the outer Catch logs it and no channel is tried.
                If mHostObject(EventReturn.DeviceIPAddress).State = DeviceState.Disabled Then Return
                ' Each branch has its own Try, so the log entry names the channel that failed. Any
                ' NotificationType not listed here is ignored.
                Select Case Notification.Notification_Type
                    Case NotificationType.Email
                        Try
                            SendMailNotification(Notification, Eventdata, EventReturn, Severity)
                        Catch ex As Exception
                            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in AlertbyNotification - Email", ex.Message)
                        End Try
                    Case NotificationType.SMS
                        Try
                            SendAlertBYSMS(Notification, Eventdata, EventReturn, Severity)
                        Catch ex As Exception
                            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("AlertbyNotification - SMS", ex.Message)
                        End Try
                    Case NotificationType.Slack
                        Try
                            SendSlackNotification(Notification, Eventdata, EventReturn, Severity)
                        Catch ex As Exception
                            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in AlertbyNotification - slack", ex.Message)
                        End Try
                    Case NotificationType.MSTeams
                        Try
                            SendMSTeamsNotification(Notification, Eventdata, EventReturn, Severity)
                        Catch ex As Exception
                            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in AlertbyNotification - MSTeams", ex.Message)
                        End Try
                End Select
            End If
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in AlertbyNotification", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one SMS for an event. NotificationParams(0) is a user name, resolved through
    ''' ServerDBlog to a UserSettings record for its MobileNr. NotificationParams(1) is an optional
    ''' message template; without one, a short fixed-format text is built. The transport is chosen
    ''' by ServerConfiguration.SMSServerType.
    ''' </summary>
    Public Function SendAlertBYSMS(ByVal Notification As NotificationSettings, ByVal EventData As String, ByVal EventReturn As LogMessageEventReturn,
                                   ByVal Severity As SeverityTypes) As Boolean
        Dim NotificationParams As New ArrayList
        Dim DeviceSettings As DeviceSettings
        Dim MobileNr As String
        Dim Msgtosend As Text.StringBuilder
        Dim Msg As String = ""
        Try
            NotificationParams = Notification.Notification_Settings
            If Not IsNothing(NotificationParams) Then
                ' A settings list with no items throws on this index. The Catch below logs that
                ' exception and the result is False.
                If Not IsNothing(NotificationParams(0)) Then
                    Dim User As UserSettings = mdDefaults.ServerDBlog.UsrMgmt_getUserSettingsByUsername(NotificationParams(0).ToString)
                    DeviceSettings = New DeviceSettings
                    ' Device settings come from the host entry for the event's IP and supply the
                    ' Note and Description used for %DEVICENOTE% and %DEVICEDESCRIPTION%. The
                    ' DeviceSettings created on the line above is replaced at once.
                    DeviceSettings = mHostObject(EventReturn.DeviceIPAddress).GetDeviceSettings
                    If Not IsNothing(User) Then
                        MobileNr = User.MobileNr
                        ' Numbers of zero or one character count as absent, and nothing is sent.
                        If MobileNr.Length > 1 Then
                            Msgtosend = New Text.StringBuilder
                            Dim SMSHandler As New SMSClass
                            ' An empty or missing template at index 1 selects the default text in
                            ' the Else branch. A list with only one item throws here instead.
                            If Not String.IsNullOrEmpty(NotificationParams(1)) Then
                                Msg = NotificationParams(1)
                                ' ReplaceSyntaxTagsWithData fills the common tags first. The three
                                ' tags below are then replaced, with an empty string when the
                                ' source value is empty, so none of those three tags reaches the
                                ' recipient as raw text.
                                Msg = ReplaceSyntaxTagsWithData(Msg, EventData, EventReturn, Severity)
                                If Not String.IsNullOrEmpty(DeviceSettings.Note) Then
                                    Msg = Replace(Msg, "%DEVICENOTE%", DeviceSettings.Note)
                                Else
                                    Msg = Replace(Msg, "%DEVICENOTE%", "")
                                End If
                                If Not String.IsNullOrEmpty(DeviceSettings.Description) Then
                                    Msg = Replace(Msg, "%DEVICEDESCRIPTION%", DeviceSettings.Description)
                                Else
                                    Msg = Replace(Msg, "%DEVICEDESCRIPTION%", "")
                                End If
                                If Not String.IsNullOrEmpty(Notification.NotificationID) Then
                                    Msg = Replace(Msg, "%NOTIFICATIONID%", Notification.NotificationID)
                                Else
                                    Msg = Replace(Msg, "%NOTIFICATIONID%", "")
                                End If
                            Else
                                ' Default text when no template is stored. For device "gw1",
                                ' description "Link down" and event data "eth0" it yields
                                ' "Alert:gw1 : Link down", a line break, then "Event: eth0". A
                                ' device note follows the event data directly, with no line break
                                ' before its "N.: " prefix.
                                With Msgtosend
                                    .Append("Alert:" & EventReturn.DeviceName & " : " & EventReturn.EventDescription)
                                    .Append(vbNewLine)
                                    .Append("Event: " & EventData)
                                    If Not String.IsNullOrEmpty(DeviceSettings.Note) Then
                                        If DeviceSettings.Note.Length > 0 Then
                                            .Append("N.: " & DeviceSettings.Note.ToString)
                                            .Append(vbNewLine)
                                        End If
                                    End If
                                End With
                                Msg = Msgtosend.ToString()
                            End If
                            ' "SMSNEOSEC" sends over UDP and reports True without any confirmation
                            ' from the server. "SMSNOWHTTP" returns whatever SendSMSViaHTTP
                            ' reports.
                            Select Case ServerConfiguration.SMSServerType
                                Case "SMSNEOSEC"
                                    SMSHandler.SendSMSviaUDP(MobileNr, Msg, ServerConfiguration.SMSServerIP, ServerConfiguration.SMSServerPort)
                                    Return True
                                Case "SMSNOWHTTP"
                                    Return SMSHandler.SendSMSViaHTTP(ServerConfiguration.SMSServerIP, ServerConfiguration.SMSServerPort, MobileNr, Msg)
                                Case Else

                            End Select
                        End If
                    Else
                        ' Reached when the user name does not resolve to a UserSettings record.
                        ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("SendAlertBYSMS - SMS", "no mobile nr.")
                        Return False
                    End If
                Else
                    ' Reached when index 0 of the settings list is Nothing.
                    ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("SendAlertBYSMS - SMS", "no data")
                    Return False
                End If
            End If
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("SendAlertBYSMS", "Error : " & ex.Message.ToString)
            Return False
        Finally
            ' Clearing the locals here does not affect a value already chosen by a Return in the
            ' Try or Catch.
            Msg = Nothing
            Msgtosend = Nothing
            DeviceSettings = Nothing
            NotificationParams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends a test SMS to the mobile number of the named user, read directly from the user table
    ''' rather than from a stored notification. An empty inMessage produces a standard text naming
    ''' the server and the current time.
    ''' </summary>
    Public Function TestSMSNotification(ByVal UserID As String, ByVal inMessage As String) As Boolean
        Dim Notification As New NotificationSettings
        Dim NotificationParams As New ArrayList
        Dim DataSet As New DataSetData
        Dim LogRow As DataRow
        Dim MobileNr As String
        Dim Msgtosend As New Text.StringBuilder
        Dim SMSHandler As New SMSClass
        Try
            NotificationParams = Notification.Notification_Settings
            ' The number is taken from column index 7 of the first row of the first table. An
            ' empty result set makes Rows(0) throw, which is logged and returns False.
            DataSet = mdDefaults.ServerDBlog.UsrMgmt_getUserByUsername(UserID)
            If Not IsNothing(DataSet) Then
                If DataSet.Status Then
                    LogRow = DataSet.Data.Tables(0).Rows(0)
                    If Not IsDBNull(LogRow(7)) Then
                        MobileNr = LogRow(7)
                        If MobileNr.Length > 1 Then
                            ' Default test body: "Sec. Srv IP : " plus LocalServername, "Event : "
                            ' plus a fixed test phrase, and "At : " plus the local time, each
                            ' followed by a line break.
                            If String.IsNullOrEmpty(inMessage) Then
                                With Msgtosend
                                    .Append("Sec. Srv IP : " & LocalServername)
                                    .Append(vbNewLine)
                                    .Append("Event : " & "Test event send from Evtelin Security Server")
                                    .Append(vbNewLine)
                                    .Append("At : " & Date.Now.ToString)
                                    .Append(vbNewLine)
                                End With
                            Else
                                With Msgtosend
                                    .Append(inMessage)
                                End With
                            End If
                            ' Same transport switch as SendAlertBYSMS: a UDP send counts as
                            ' success once the call returns, and an HTTP failure returns False.
                            Select Case ServerConfiguration.SMSServerType
                                Case "SMSNEOSEC"
                                    SMSHandler.SendSMSviaUDP(MobileNr, Msgtosend.ToString, ServerConfiguration.SMSServerIP, ServerConfiguration.SMSServerPort)
                                Case "SMSNOWHTTP"
                                    If Not SMSHandler.SendSMSViaHTTP(ServerConfiguration.SMSServerIP, ServerConfiguration.SMSServerPort, MobileNr, Msgtosend.ToString) Then Return False
                            End Select
                            Return True
                        End If
                    Else
                        ' A DBNull mobile number is logged and no SMS is sent.
                        ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("TestSMSNotification - SMS", "no mobilenr.")
                    End If
                Else
                    ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("TestSMSNotification - SMS", "no data")
                End If
            End If
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in TestSMSNotification - SendSMS", ex.Message)
            Return False
        Finally
            Notification = Nothing
            MobileNr = Nothing
            NotificationParams = Nothing
            DataSet = Nothing
            Msgtosend = Nothing
            SMSHandler = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends a test message to the MS Teams target stored at index 0 of an existing notification's
    ''' settings list. Status True means SendMSTeamsMessage returned without throwing. A missing ID
    ''' returns Status False with an explanatory text and sends nothing.
    ''' </summary>
    Public Function TestMSTeamsNotification(ByVal NotificationID As String, ByVal inMessage As String) As ActionResult
        Dim Notification As New NotificationSettings
        Dim MobileNr As String
        Dim NotificationParams As New ArrayList
        Dim DataSet As New DataSetData
        Dim Msgtosend As New Text.StringBuilder
        Dim ReturnVal As New ActionResult
        Try
            ' Contains is checked before Find, so an unknown ID yields a readable status instead
            ' of an exception.
            If NotificationCollection.Contains(NotificationID) Then
                Notification = NotificationCollection.Find(NotificationID)
                NotificationParams = Notification.Notification_Settings
            Else
                ReturnVal.Status = False
                ReturnVal.StatusText = "Could Not Find Notification Configuration"
                Return ReturnVal
            End If
            ' An empty inMessage is replaced by the same standard test text that
            ' TestSMSNotification uses.
            If String.IsNullOrEmpty(inMessage) Then
                With Msgtosend
                    .Append("Sec. Srv IP : " & LocalServername)
                    .Append(vbNewLine)
                    .Append("Event : " & "Test event send from Evtelin Security Server")
                    .Append(vbNewLine)
                    .Append("At : " & Date.Now.ToString)
                    .Append(vbNewLine)
                End With
            Else
                With Msgtosend
                    .Append(inMessage)
                End With
            End If
            ' Tests pass SeverityTypes.LogAlways, independent of any event severity.
            Call SendMSTeamsMessage("Evtelin MS Teams test Message", Msgtosend.ToString, NotificationParams(0), SeverityTypes.LogAlways)
            ReturnVal.Status = True
            Return ReturnVal
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in TestMSTeamsNotification - MS Teams", ex.Message)
            ReturnVal.Status = False
            ReturnVal.StatusText = "Error in TestMSTeamsNotification " & ex.Message.ToString
            Return ReturnVal
        Finally
            Notification = Nothing
            MobileNr = Nothing
            NotificationParams = Nothing
            DataSet = Nothing
            Msgtosend = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Slack counterpart of TestMSTeamsNotification. It sends to the target at index 0 of the
    ''' stored settings through SendSlackMessage, and its ActionResult follows the same rules.
    ''' </summary>
    Public Function TestSlackNotification(ByVal NotificationID As String, ByVal inMessage As String) As ActionResult
        Dim Notification As New NotificationSettings
        Dim MobileNr As String
        Dim NotificationParams As New ArrayList
        Dim DataSet As New DataSetData
        Dim Msgtosend As New Text.StringBuilder
        Dim ReturnVal As New ActionResult
        Try
            If NotificationCollection.Contains(NotificationID) Then
                Notification = NotificationCollection.Find(NotificationID)
                NotificationParams = Notification.Notification_Settings
            Else
                ReturnVal.Status = False
                ReturnVal.StatusText = "Could Not Find Notification Configuration"
                Return ReturnVal
            End If
            If String.IsNullOrEmpty(inMessage) Then
                With Msgtosend
                    .Append("Sec. Srv IP : " & LocalServername)
                    .Append(vbNewLine)
                    .Append("Event : " & "Test event send from Evtelin Security Server")
                    .Append(vbNewLine)
                    .Append("At : " & Date.Now.ToString)
                    .Append(vbNewLine)
                End With
            Else
                With Msgtosend
                    .Append(inMessage)
                End With
            End If
            ' Only index 0 of the settings is used; stored Slack subject and body templates play
            ' no part in the test.
            Call SendSlackMessage("Evtelin MS Teams test Message", Msgtosend.ToString, NotificationParams(0), SeverityTypes.LogAlways)
            ReturnVal.Status = True
            Return ReturnVal
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in TestSlackNotification - MS Teams", ex.Message)
            ReturnVal.Status = False
            ReturnVal.StatusText = "Error in TestSlackNotification " & ex.Message.ToString
            Return ReturnVal
        Finally
            Notification = Nothing
            MobileNr = Nothing
            NotificationParams = Nothing
            DataSet = Nothing
            Msgtosend = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces the global NotificationCollection with the contents of the XML file at mypath. A
    ''' missing file leaves the current collection as it is. A read or deserialize error is logged
    ''' and also leaves it unchanged, because the assignment happens only after Deserialize
    ''' succeeds.
    ''' </summary>
    Public Sub LoadNotificationSettingsFromDisk(ByRef mypath As String)
        Dim ser As System.Xml.Serialization.XmlSerializer
        Try
            If System.IO.File.Exists(mypath) Then
                ser = New System.Xml.Serialization.XmlSerializer(GetType(NotificationSettingsCollection))
                ' FileMode.Open requires the file to exist, and the Using block closes the stream
                ' even when Deserialize throws.
                Using stream As System.IO.FileStream = New System.IO.FileStream(mypath, System.IO.FileMode.Open)
                    Dim Settings As NotificationSettingsCollection = CType(ser.Deserialize(stream), NotificationSettingsCollection)
                    'update global collection
                    NotificationCollection = Settings
                End Using
                ser = Nothing
            End If
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in LoadNotificationSettingsFromDisk", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole collection as XML to mypath with FileMode.Create, which creates the file or
    ''' truncates an existing one. A successful write therefore leaves the file holding exactly the
    ''' collection passed in. Errors are logged and rethrown so callers can report failure.
    ''' </summary>
    Public Sub SaveNotificationSettingsToDisk(ByRef mypath As String, ByRef mySettings As NotificationSettingsCollection)
        Dim ser As System.Xml.Serialization.XmlSerializer
        Try
            ser = New System.Xml.Serialization.XmlSerializer(GetType(NotificationSettingsCollection))
            Using stream As System.IO.FileStream = New System.IO.FileStream(mypath, System.IO.FileMode.Create)
                ser.Serialize(stream, mySettings)
            End Using
            ser = Nothing
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in SaveNotificationSettingsToDisk", ex.Message)
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Loads from notificationsettings.xml under AppPath. LoadNotificationSettingsFromDisk already
    ''' logs its own errors, and anything else is swallowed here.
    ''' </summary>
    Public Sub LoadNotificationSettings()
        Try
            Call LoadNotificationSettingsFromDisk(AppPath & "\notificationsettings.xml")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saves the current global collection to the same file that LoadNotificationSettings reads.
    ''' Each add, update and remove in this module calls it after changing memory, and its
    ''' exceptions propagate to them.
    ''' </summary>
    Public Sub SaveNotificationSettings()
        Try
            Call SaveNotificationSettingsToDisk(AppPath & "\notificationsettings.xml", NotificationCollection)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sends one e-mail for an event. The subject and body templates come from settings indexes 2
    ''' and 3 and the recipient from index 1. The sender comes from index 0 unless a server-wide
    ''' default sender is set. When either template ends up empty, a fixed-format subject and body
    ''' replace both.
    ''' </summary>
    Public Sub SendMailNotification(ByVal notification As NotificationSettings, ByVal EventData As String, ByVal EventReturn As LogMessageEventReturn, ByVal Severity As SeverityTypes)
        Dim MailNotificationSettings As New ArrayList
        Dim DevSettings As New DeviceSettings
        Dim Filenames As String() = Nothing
        Dim MailText As New Text.StringBuilder
        Dim EmailSubject As String
        Dim EmailBody As String
        Try
            MailNotificationSettings = notification.Notification_Settings
            DevSettings = mHostObject(EventReturn.DeviceIPAddress).GetDeviceSettings
            ' These indexes follow the layout written by AddEmailNotification and
            ' UpdateEmailNotification. A shorter list throws here, and this method's Catch logs
            ' the error.
            EmailSubject = MailNotificationSettings(2)
            EmailBody = MailNotificationSettings(3)
            If Not String.IsNullOrEmpty(EmailSubject) Then
                ' Tag replacement on the subject follows the same steps as the SMS path: common
                ' tags first, then %DEVICENOTE%, %DEVICEDESCRIPTION% and %NOTIFICATIONID%, each
                ' removed when its value is empty.
                EmailSubject = ReplaceSyntaxTagsWithData(EmailSubject, EventData, EventReturn, Severity)
                If Not String.IsNullOrEmpty(DevSettings.Note) Then
                    EmailSubject = Replace(EmailSubject, "%DEVICENOTE%", DevSettings.Note)
                Else
                    EmailSubject = Replace(EmailSubject, "%DEVICENOTE%", "")
                End If
                If Not String.IsNullOrEmpty(DevSettings.Description) Then
                    EmailSubject = Replace(EmailSubject, "%DEVICEDESCRIPTION%", DevSettings.Description)
                Else
                    EmailSubject = Replace(EmailSubject, "%DEVICEDESCRIPTION%", "")
                End If
                If Not String.IsNullOrEmpty(notification.NotificationID) Then
                    EmailSubject = Replace(EmailSubject, "%NOTIFICATIONID%", notification.NotificationID)
                Else
                    EmailSubject = Replace(EmailSubject, "%NOTIFICATIONID%", "")
                End If
            End If
            If Not String.IsNullOrEmpty(EmailBody) Then
                EmailBody = ReplaceSyntaxTagsWithData(EmailBody, EventData, EventReturn, Severity)
                If Not String.IsNullOrEmpty(DevSettings.Note) Then
                    EmailBody = Replace(EmailBody, "%DEVICENOTE%", DevSettings.Note)
                Else
                    EmailBody = Replace(EmailBody, "%DEVICENOTE%", "")
                End If
                If Not String.IsNullOrEmpty(DevSettings.Description) Then
                    EmailBody = Replace(EmailBody, "%DEVICEDESCRIPTION%", DevSettings.Description)
                Else
                    EmailBody = Replace(EmailBody, "%DEVICEDESCRIPTION%", "")
                End If
                If Not String.IsNullOrEmpty(notification.NotificationID) Then
                    EmailBody = Replace(EmailBody, "%NOTIFICATIONID%", notification.NotificationID)
                Else
                    EmailBody = Replace(EmailBody, "%NOTIFICATIONID%", "")
                End If
            End If
            ' Uses Or, so if only one of subject and body is empty, the other custom text is
            ' discarded and both defaults are used. ReplaceSyntaxTagsWithData returns "" when it
            ' throws, which also leads here.
            If String.IsNullOrEmpty(EmailSubject) Or String.IsNullOrEmpty(EmailBody) Then
                With MailText
                    .Append(mdSyslogFunctions.SeverityTypeToString(Severity) & " : " & EventReturn.EventDescription)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    .Append("Devicename : " & EventReturn.DeviceName)
                    .Append(vbNewLine)
                    .Append("Device IP : " & EventReturn.DeviceIPAddress)
                    .Append(vbNewLine)
                    If Not String.IsNullOrEmpty(DevSettings.Description) Then
                        .Append("Description : " & DevSettings.Description.ToString)
                        .Append(vbNewLine)
                    End If
                    .Append("Event : " & EventData)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    ' The alert time line is written only for a positive UTCTime, converted with
                    ' UTCtoDate.
                    If EventReturn.UTCTime > 0 Then
                        .Append("Alert Time : " & UTCtoDate(EventReturn.UTCTime))
                        .Append(vbNewLine)
                    End If
                    .Append("Alert fired " & EventReturn.AlertCounts & " time(s)")
                    .Append(vbNewLine)
                    .Append("Events collapsed " & EventReturn.EventCount)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    .Append("Security Server IP : " & LocalServername)
                    .Append(vbNewLine)
                    .Append("Notification ID : " & notification.NotificationID)
                    .Append(vbNewLine)
                    .Append("Alert ID : " & EventReturn.AlertID)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    If Not String.IsNullOrEmpty(DevSettings.Note) Then
                        .Append("Note : " & DevSettings.Note.ToString)
                        .Append(vbNewLine)
                    End If
                End With
                EmailBody = MailText.ToString
                ' Default subject: device "gw1" with description "Link down" gives "gw1 ("
                ' followed by its IP address and ") Link down".
                EmailSubject = EventReturn.DeviceName & " (" & EventReturn.DeviceIPAddress & ") " & EventReturn.EventDescription
            End If
            ' A non-empty ServerConfiguration.defFromNotificationEmailAddress overrides the sender
            ' stored at index 0 for every e-mail notification. Both branches take the recipient
            ' from index 1.
            If String.IsNullOrEmpty(ServerConfiguration.defFromNotificationEmailAddress) Then
                MailAlerter.SendMail(MailNotificationSettings(0), MailNotificationSettings(1), EmailSubject, EmailBody, Filenames, False)
            Else
                MailAlerter.SendMail(ServerConfiguration.defFromNotificationEmailAddress, MailNotificationSettings(1), EmailSubject, EmailBody, Filenames, False)
            End If
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in AlertbyNotification - Email", ex.Message)
        Finally
            MailNotificationSettings = Nothing
            DevSettings = Nothing
            Filenames = Nothing
            MailText = Nothing
            EmailSubject = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the common placeholder tags in a template with event values and turns numbers such
    ''' as AlertCounts into text, so "%ALERTCOUNT% hits" with AlertCounts 3 becomes "3 hits". Every
    ''' caller checks for empty text before calling, and an exception yields "".
    ''' </summary>
    Public Function ReplaceSyntaxTagsWithData(ByVal TextToBeReplaced As String, ByVal EventData As String, ByVal EventReturn As LogMessageEventReturn, ByVal Severity As PelbeVel.SeverityTypes) As String
        Try
            If Not String.IsNullOrEmpty(TextToBeReplaced) Then
                ' The replacements run one after another on the growing text, so a value inserted
                ' by an earlier line that contains a later tag is expanded as well. %DESCRIPTION%
                ' needs the percent sign directly before it, so it does not touch
                ' %DEVICEDESCRIPTION%, which callers replace afterwards.
                TextToBeReplaced = Replace(TextToBeReplaced, "%DEVICEIPADDRESS%", EventReturn.DeviceIPAddress)
                TextToBeReplaced = Replace(TextToBeReplaced, "%DEVICEHOSTNAME%", EventReturn.DeviceName)
                TextToBeReplaced = Replace(TextToBeReplaced, "%ALERTCOUNT%", EventReturn.AlertCounts)
                TextToBeReplaced = Replace(TextToBeReplaced, "%ALERTID%", EventReturn.AlertID)
                TextToBeReplaced = Replace(TextToBeReplaced, "%EVENTCOUNT%", EventReturn.EventCount)
                TextToBeReplaced = Replace(TextToBeReplaced, "%DESCRIPTION%", EventReturn.EventDescription)
                TextToBeReplaced = Replace(TextToBeReplaced, "%EVENTDATA%", EventData)
                TextToBeReplaced = Replace(TextToBeReplaced, "%EVENTTEXT%", EventReturn.EventText)
                TextToBeReplaced = Replace(TextToBeReplaced, "%FIRSTALERTTIME%", EventReturn.TimeFirstAlert)
                TextToBeReplaced = Replace(TextToBeReplaced, "%FIRSTEVENTTIME%", EventReturn.TimeFirstEvent)
                TextToBeReplaced = Replace(TextToBeReplaced, "%LASTEVENTTIME%", EventReturn.TimeLastEvent)
                TextToBeReplaced = Replace(TextToBeReplaced, "%SECURITYSERVER%", LocalServername)
                TextToBeReplaced = Replace(TextToBeReplaced, "%SEVERITY%", SeverityTypeToString(Severity))
                Return TextToBeReplaced
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sends one Slack message for an event. The target is read from settings index 0, and the
    ''' subject and body templates from indexes 1 and 2. When neither yields text, a fixed-format
    ''' message with a device-based subject is sent instead.
    ''' </summary>
    Public Sub SendSlackNotification(ByVal notification As NotificationSettings, ByVal EventData As String, ByVal EventReturn As LogMessageEventReturn, ByVal Severity As SeverityTypes)
        Dim SlackSettings As New ArrayList
        Dim DevSettings As New DeviceSettings
        Dim Filenames As String() = Nothing
        Dim MailText As New Text.StringBuilder
        Dim SlackSubject As String
        Dim SlackBody As String
        Try
            SlackSettings = notification.Notification_Settings
            DevSettings = mHostObject(EventReturn.DeviceIPAddress).GetDeviceSettings
            ' Templates are read only when the list holds exactly three items. Any other count
            ' leaves both Nothing, which leads to the default message.
            If SlackSettings.Count = 3 Then
                SlackSubject = SlackSettings(1)
                SlackBody = SlackSettings(2)
            End If
            ' Body and subject each get the common tags plus the three device and ID tags, as in
            ' SendMailNotification.
            If Not String.IsNullOrEmpty(SlackBody) Then
                SlackBody = ReplaceSyntaxTagsWithData(SlackBody, EventData, EventReturn, Severity)
                If Not String.IsNullOrEmpty(DevSettings.Note) Then
                    SlackBody = Replace(SlackBody, "%DEVICENOTE%", DevSettings.Note)
                Else
                    SlackBody = Replace(SlackBody, "%DEVICENOTE%", "")
                End If
                If Not String.IsNullOrEmpty(DevSettings.Description) Then
                    SlackBody = Replace(SlackBody, "%DEVICEDESCRIPTION%", DevSettings.Description)
                Else
                    SlackBody = Replace(SlackBody, "%DEVICEDESCRIPTION%", "")
                End If
                If Not String.IsNullOrEmpty(notification.NotificationID) Then
                    SlackBody = Replace(SlackBody, "%NOTIFICATIONID%", notification.NotificationID)
                Else
                    SlackBody = Replace(SlackBody, "%NOTIFICATIONID%", "")
                End If
            End If

            If Not String.IsNullOrEmpty(SlackSubject) Then
                SlackSubject = ReplaceSyntaxTagsWithData(SlackSubject, EventData, EventReturn, Severity)
                If Not String.IsNullOrEmpty(DevSettings.Note) Then
                    SlackSubject = Replace(SlackSubject, "%DEVICENOTE%", DevSettings.Note)
                Else
                    SlackSubject = Replace(SlackSubject, "%DEVICENOTE%", "")
                End If
                If Not String.IsNullOrEmpty(DevSettings.Description) Then
                    SlackSubject = Replace(SlackSubject, "%DEVICEDESCRIPTION%", DevSettings.Description)
                Else
                    SlackSubject = Replace(SlackSubject, "%DEVICEDESCRIPTION%", "")
                End If
                If Not String.IsNullOrEmpty(notification.NotificationID) Then
                    SlackSubject = Replace(SlackSubject, "%NOTIFICATIONID%", notification.NotificationID)
                Else
                    SlackSubject = Replace(SlackSubject, "%NOTIFICATIONID%", "")
                End If
            End If

            ' Uses And, so the default is used only when both texts are empty. A body without a
            ' subject, or the reverse, is sent as it is.
            If String.IsNullOrEmpty(SlackBody) And String.IsNullOrEmpty(SlackSubject) Then
                With MailText
                    .Append("Alert : " & EventReturn.EventDescription)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    .Append("Devicename : " & EventReturn.DeviceName)
                    .Append(vbNewLine)
                    .Append("Device IP : " & EventReturn.DeviceIPAddress)
                    .Append(vbNewLine)
                    If Not String.IsNullOrEmpty(DevSettings.Description) Then
                        .Append("Description : " & DevSettings.Description.ToString)
                        .Append(vbNewLine)
                    End If
                    .Append("Event : " & EventData)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    If EventReturn.UTCTime > 0 Then
                        .Append("Alert Time : " & UTCtoDate(EventReturn.UTCTime))
                        .Append(vbNewLine)
                    End If
                    .Append("Alert fired " & EventReturn.AlertCounts & " time(s)")
                    .Append(vbNewLine)
                    .Append("Events collapsed " & EventReturn.EventCount)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    .Append("Security Server IP : " & LocalServername)
                    .Append(vbNewLine)
                    .Append("Notification ID : " & notification.NotificationID)
                    .Append(vbNewLine)
                    .Append("Alert ID : " & EventReturn.AlertID)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    If Not String.IsNullOrEmpty(DevSettings.Note) Then
                        .Append("Note : " & DevSettings.Note.ToString)
                        .Append(vbNewLine)
                    End If
                End With
                ' Same default subject format as e-mail: device name, IP in parentheses, then the
                ' event description.
                SlackSubject = EventReturn.DeviceName & " (" & EventReturn.DeviceIPAddress & ") " & EventReturn.EventDescription
                ' SendSlackMessage receives the subject, the built text, the target from index 0,
                ' and then the event severity.
                Call SendSlackMessage(SlackSubject, MailText.ToString, SlackSettings(0), Severity)
            Else
                Call SendSlackMessage(SlackSubject, SlackBody, SlackSettings(0), Severity)
            End If
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in SendSlackNotification - Email", ex.Message)
        Finally
            SlackSettings = Nothing
            DevSettings = Nothing
            Filenames = Nothing
            MailText = Nothing
            SlackSubject = Nothing
            SlackBody = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sends one MS Teams message for an event, with the target at settings index 0, a body
    ''' template at index 1 and a subject template at index 2, the reverse of the Slack layout. Both
    ''' templates get the same tag replacement as the other channels, and a fixed-format message is
    ''' built when both are empty.
    ''' </summary>
    Public Sub SendMSTeamsNotification(ByVal notification As NotificationSettings, ByVal EventData As String, ByVal EventReturn As LogMessageEventReturn, ByVal Severity As SeverityTypes)
        Dim MSTeamsNotificationSettings As New ArrayList
        Dim DevSettings As New DeviceSettings
        Dim Filenames As String() = Nothing
        Dim MailText As New Text.StringBuilder
        Dim MSTeamsSubject As String
        Dim MSTeamsBody As String
        Try
            MSTeamsNotificationSettings = notification.Notification_Settings
            DevSettings = mHostObject(EventReturn.DeviceIPAddress).GetDeviceSettings
            ' Unlike the Slack path there is no count check, so a list with fewer than three items
            ' throws here and the Catch logs the error.
            MSTeamsBody = MSTeamsNotificationSettings(1)
            MSTeamsSubject = MSTeamsNotificationSettings(2)
            If Not String.IsNullOrEmpty(MSTeamsBody) Then
                MSTeamsBody = ReplaceSyntaxTagsWithData(MSTeamsBody, EventData, EventReturn, Severity)
                If Not String.IsNullOrEmpty(DevSettings.Note) Then
                    MSTeamsBody = Replace(MSTeamsBody, "%DEVICENOTE%", DevSettings.Note)
                Else
                    MSTeamsBody = Replace(MSTeamsBody, "%DEVICENOTE%", "")
                End If
                If Not String.IsNullOrEmpty(DevSettings.Description) Then
                    MSTeamsBody = Replace(MSTeamsBody, "%DEVICEDESCRIPTION%", DevSettings.Description)
                Else
                    MSTeamsBody = Replace(MSTeamsBody, "%DEVICEDESCRIPTION%", "")
                End If
                If Not String.IsNullOrEmpty(notification.NotificationID) Then
                    MSTeamsBody = Replace(MSTeamsBody, "%NOTIFICATIONID%", notification.NotificationID)
                Else
                    MSTeamsBody = Replace(MSTeamsBody, "%NOTIFICATIONID%", "")
                End If
            End If
            If Not String.IsNullOrEmpty(MSTeamsSubject) Then
                MSTeamsSubject = ReplaceSyntaxTagsWithData(MSTeamsSubject, EventData, EventReturn, Severity)
                If Not String.IsNullOrEmpty(DevSettings.Note) Then
                    MSTeamsSubject = Replace(MSTeamsSubject, "%DEVICENOTE%", DevSettings.Note)
                Else
                    MSTeamsSubject = Replace(MSTeamsSubject, "%DEVICENOTE%", "")
                End If
                If Not String.IsNullOrEmpty(DevSettings.Description) Then
                    MSTeamsSubject = Replace(MSTeamsSubject, "%DEVICEDESCRIPTION%", DevSettings.Description)
                Else
                    MSTeamsSubject = Replace(MSTeamsSubject, "%DEVICEDESCRIPTION%", "")
                End If
                If Not String.IsNullOrEmpty(notification.NotificationID) Then
                    MSTeamsSubject = Replace(MSTeamsSubject, "%NOTIFICATIONID%", notification.NotificationID)
                Else
                    MSTeamsSubject = Replace(MSTeamsSubject, "%NOTIFICATIONID%", "")
                End If
            End If

            ' As with Slack, the default is used only when both body and subject are empty.
            If String.IsNullOrEmpty(MSTeamsBody) And String.IsNullOrEmpty(MSTeamsSubject) Then
                With MailText
                    .Append("Alert : " & EventReturn.EventDescription)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    .Append("Devicename : " & EventReturn.DeviceName)
                    .Append(vbNewLine)
                    .Append("Device IP : " & EventReturn.DeviceIPAddress)
                    .Append(vbNewLine)
                    If Not String.IsNullOrEmpty(DevSettings.Description) Then
                        .Append("Description : " & DevSettings.Description.ToString)
                        .Append(vbNewLine)
                    End If
                    .Append("Event : " & EventData)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    If EventReturn.UTCTime > 0 Then
                        .Append("Alert Time : " & UTCtoDate(EventReturn.UTCTime))
                        .Append(vbNewLine)
                    End If
                    .Append("Alert fired " & EventReturn.AlertCounts & " time(s)")
                    .Append(vbNewLine)
                    .Append("Events collapsed " & EventReturn.EventCount)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    .Append("Security Server IP : " & LocalServername)
                    .Append(vbNewLine)
                    .Append("Notification ID : " & notification.NotificationID)
                    .Append(vbNewLine)
                    .Append("Alert ID : " & EventReturn.AlertID)
                    .Append(vbNewLine)
                    .Append(vbNewLine)
                    If Not String.IsNullOrEmpty(DevSettings.Note) Then
                        .Append("Note : " & DevSettings.Note.ToString)
                        .Append(vbNewLine)
                    End If
                End With
                MSTeamsSubject = EventReturn.DeviceName & " (" & EventReturn.DeviceIPAddress & ") " & EventReturn.EventDescription
                Call SendMSTeamsMessage(MSTeamsSubject, MailText.ToString, MSTeamsNotificationSettings(0), Severity)
            Else
                Call SendMSTeamsMessage(MSTeamsBody, MSTeamsSubject, MSTeamsNotificationSettings(0), Severity)
            End If

        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in SendMSTeamsNotification - MSTeams", ex.Message)
        Finally
            MSTeamsNotificationSettings = Nothing
            DevSettings = Nothing
            Filenames = Nothing
            MailText = Nothing
            MSTeamsSubject = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sends a free-text SMS straight to a number and reports the outcome in an ActionResult.
    ''' Inputs are checked in order: empty number, non-numeric number, then empty message. The first
    ''' failure returns with its own text and nothing is sent.
    ''' </summary>
    Public Function SendSMSMessage(ByVal MobileNumber As String, ByVal Message As String) As PelbeVel.ActionResult
        Dim SMSHandler As New SMSClass
        Dim MyReturn As New PelbeVel.ActionResult
        Try
            If String.IsNullOrEmpty(MobileNumber) Then
                MyReturn.Status = False
                MyReturn.StatusText = "No Mobile number applied. Please submit a Mobile Number."
                Return MyReturn
            End If
            ' IsNumeric accepts any text Visual Basic can read as a number, so this step tests
            ' only that the number is numeric, not its length or layout.
            If Not IsNumeric(MobileNumber) Then
                MyReturn.Status = False
                MyReturn.StatusText = "Mobile Number is not a numeric value, please submit a Mobile Number."
                Return MyReturn
            End If
            If String.IsNullOrEmpty(Message) Then
                MyReturn.Status = False
                MyReturn.StatusText = "No Message applied for SMS, please submit a message to send."
                Return MyReturn
            End If
            ' The UDP branch gives no result to check, so it falls through to the success text;
            ' only the HTTP branch can report a send failure here.
            Select Case ServerConfiguration.SMSServerType
                Case "SMSNEOSEC"
                    SMSHandler.SendSMSviaUDP(MobileNumber, Message.ToString, ServerConfiguration.SMSServerIP, ServerConfiguration.SMSServerPort)
                Case "SMSNOWHTTP"
                    ' A False result from SendSMSViaHTTP returns a failure text naming the number.
                    If SMSHandler.SendSMSViaHTTP(ServerConfiguration.SMSServerIP, ServerConfiguration.SMSServerPort, MobileNumber, Message.ToString) = False Then
                        MyReturn.Status = False
                        MyReturn.StatusText = "Failed to send SMS via SMSNOWHTTP to : " & MobileNumber
                        Return MyReturn
                    End If
            End Select
            MyReturn.Status = True
            MyReturn.StatusText = "SMS Send to : " & MobileNumber
            Return MyReturn
        Catch ex As Exception
            ' Exceptions from the SMS handler come back as Status False with the exception message
            ' rather than being rethrown.
            MyReturn.Status = False
            MyReturn.StatusText = "Failed to send  SMS " & ex.Message.ToString
            Return MyReturn
        Finally
            SMSHandler = Nothing
        End Try
    End Function


End Module
