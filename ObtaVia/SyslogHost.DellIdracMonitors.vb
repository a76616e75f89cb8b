' Each method polls one iDRAC hardware health code over SNMP (disk, power supply, temperature, fan
' or voltage), turns it into a text label and records it against the monitor described by
' snmpconf. Each follows the same order. It reads the code either directly or through a network
' agent, then stores a sample in the server log database. It then refreshes a keyed data bucket on
' snmpconf and marks the monitor OK. If a matching log event action exists, it runs the string
' threshold check, and finally it saves the monitor status. When the reply or the SNMP client is
' Nothing, a method stores a zero sample with full data loss, sets Status to 0 and saves the
' status before returning. All five methods share snmpClient, DeviceConfiguration, IPAddress and
' LogMessageEventCollection from the rest of the class.
Imports PelbeVel
Imports vb = Microsoft.VisualBasic

Partial Public Class SyslogHost




    ''' <summary>
    ''' Reads a physical disk state code and maps codes 1 to 9 to labels from Unknown to Removed.
    ''' StatTime is used both as the sample time in the log database and as the bucket's
    ''' DateTimeUTC.
    ''' </summary>
    Public Sub MonitorSNMPHWHDelliDrac_Disk(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        ' The code and its label are declared outside the Try and the If so the threshold check
        ' after the If block can still read them. They start as 0 and empty text.
        Dim tNetState As Long = 0
        Dim tNetLastChangeString As String = ""
        Dim NetworkAgentID As String = ""
        Try
            ' DeviceConfiguration is read inside the Try, so an exception here ends in the Catch
            ' block, which saves status 0 with the exception message.
            NetworkAgentID = DeviceConfiguration.NetworkAgentID
            Dim snmpdata As PelbeVel.SNMP_Data
            ' Both query routes sit under this test. When snmpClient is Nothing, even a device set
            ' up to use a network agent is reported as "SNMP Agent Not available".
            If vb.IsNothing(snmpClient) = False Then


                ' A Nothing or empty agent ID sends the query straight from this host through
                ' snmpClient. Otherwise the same address, SNMP credential and OID are passed with
                ' the agent ID to NetworkAgent_Dell_iDrac.
                If String.IsNullOrEmpty(NetworkAgentID) Then
                    snmpdata = snmpClient.getSNMPHWH_Dell_iDrac_Disk(Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_Dell_iDrac.NetworkAgent_getSNMPHWHDelliDrac_Disk(NetworkAgentID, Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                ' A Nothing reply stores a sample with value 0, empty text, DataLoss 100 and
                ' response time 0, so the history shows the missed poll. LastValue is left
                ' untouched and keeps the previous reading. Status 0 is saved and the method
                ' returns before the bucket and threshold handling.
                If vb.IsNothing(snmpdata) = True Then
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "Could not contact device"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    Exit Sub
                End If
                ' CLng converts the reply value. A value that cannot be converted throws and falls
                ' to the outer Catch, so no sample is stored for this poll.
                tNetState = CLng(snmpdata.Value)
                ' For example, a reply of 7 gives "Failed" and is stored as 7.0 with the reply's
                ' DataLoss and ResponseTime. A code outside 1 to 9, such as 0, matches no Case, so
                ' the label stays empty while the number is still recorded.
                Select Case tNetState
                    Case 1
                        tNetLastChangeString = "Unknown"
                    Case 2
                        tNetLastChangeString = "Ready"
                    Case 3
                        tNetLastChangeString = "Online"
                    Case 4
                        tNetLastChangeString = "Foreign"
                    Case 5
                        tNetLastChangeString = "Offline"
                    Case 6
                        tNetLastChangeString = "Blocked"
                    Case 7
                        tNetLastChangeString = "Failed"
                    Case 8
                        tNetLastChangeString = "Non-Raid"
                    Case 9
                        tNetLastChangeString = "Removed"

                End Select
                snmpconf.LastTextValue = tNetLastChangeString
                ' The sample is written before the bucket and threshold steps, so it stays stored
                ' even if a later step throws.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(tNetState), tNetLastChangeString, snmpdata.DataLoss, snmpdata.ResponseTime)

                Try
                    ' The bucket is looked up by the key "DISKHEALTH" in snmpconf.DataBuckets. A
                    ' Nothing result leads to a new bucket being added, so later polls find it and
                    ' update the same bucket rather than adding another.
                    Dim db As DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "DISKHEALTH")
                    If vb.IsNothing(db) = False Then
                        ' An existing bucket gets its value, text and time refreshed. Its
                        ' description and type keep what they were given when it was created.
                        db.Val = tNetState
                        db.TextVal = tNetLastChangeString
                        db.DateTimeUTC = StatTime
                    Else
                        ' Key, description, MonType and legend are set only when the bucket is
                        ' first created.
                        db = New DataBucket
                        db.Key = "DISKHEALTH"
                        db.Description = "Disk Health"
                        db.MonType = MonitorType.HWHDISKMONITOR
                        db.Val = CDbl(snmpdata.Value)
                        db.TextVal = tNetLastChangeString
                        db.DateTimeUTC = StatTime
                        db.Legend = "Health State"
                        snmpconf.DataBuckets.Add(db)
                    End If
                Catch ex As Exception

                End Try

                ' An exception inside the bucket block is caught by its own empty Catch, so the
                ' monitor is still marked OK here. A bucket failure therefore never changes the
                ' status.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = snmpdata.Value
                snmpconf.LastTextValue = tNetLastChangeString
            Else
                ' When snmpClient is Nothing, the same gap sample as for a Nothing reply is
                ' stored, but the status text names the SNMP agent.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Exit Sub
            End If
            Dim tFoundIndex As Integer = 0
            ' The log event action is looked up by the monitor type prefix plus the monitor ID;
            ' for example, MonitorID 42 gives "HWHDISKMONITOR_42". A negative index means none is
            ' configured, and the threshold check is skipped.
            tFoundIndex = LogMessageEventCollection.Find("HWHDISKMONITOR_" & snmpconf.MonitorID)
            If tFoundIndex >= 0 Then
                Dim tLogEvent As New mLogMessageEventAction
                tLogEvent = LogMessageEventCollection.Item(tFoundIndex)
                ' The threshold check is given the label, not the numeric code. The configuration
                ' it returns replaces snmpconf, so its changes are what the next line saves.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, tNetLastChangeString, Me.DeviceConfiguration, StatTime, tLogEvent)
            End If
            ' Status is saved only once on the success path, after the threshold check, so any
            ' status the check sets is the one persisted.
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Any exception not caught earlier lands here. It is reported through WriteToErrorLog
            ' and saved as status 0 with the exception message as status text. No gap sample is
            ' added here.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWHDelliDrac_Disk ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Reads a power supply status code and maps codes 1 to 6 to labels (Other, Unknown, Ok, Non
    ''' Critical, Critical and the sixth label). The flow otherwise matches the disk method, except
    ''' that the reply test comes first and the failure path sits in the Else.
    ''' </summary>
    Public Sub MonitorSNMPHWH_Dell_iDrac_PSU(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim tNetState As Long = 0
        Dim tNetLastChangeString As String = ""
        Dim NetworkAgentID As String = ""
        Try
            NetworkAgentID = DeviceConfiguration.NetworkAgentID
            Dim snmpdata As PelbeVel.SNMP_Data
            If vb.IsNothing(snmpClient) = False Then


                If String.IsNullOrEmpty(NetworkAgentID) Then
                    snmpdata = snmpClient.getSNMPHWH_Dell_iDrac_PSU(Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_Dell_iDrac.NetworkAgent_getSNMPHWHDelliDrac_PSU(NetworkAgentID, Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                ' A non-Nothing reply takes the success path. A Nothing reply drops to the Else
                ' branch, which stores the gap sample and returns.
                If vb.IsNothing(snmpdata) = False Then
                    tNetState = CLng(snmpdata.Value)
                    ' For example, 5 gives "Critical" and 3 gives "Ok". Any code above 6 or below
                    ' 1 leaves the label empty.
                    Select Case tNetState
                        Case 1
                            tNetLastChangeString = "Other"
                        Case 2
                            tNetLastChangeString = "Unknown"
                        Case 3
                            tNetLastChangeString = "Ok"
                        Case 4
                            tNetLastChangeString = "Non Critical"
                        Case 5
                            tNetLastChangeString = "Critical"
                        Case 6
                            tNetLastChangeString = "Non Receveable"

                    End Select
                    ' LastValue takes the converted code here. These two fields are set again
                    ' after the bucket block, but status is only saved after the threshold check.
                    snmpconf.LastValue = tNetState
                    snmpconf.LastTextValue = tNetLastChangeString
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(tNetState), tNetLastChangeString, snmpdata.DataLoss, snmpdata.ResponseTime)
                    Try
                        ' The bucket key is "PSUHEALTH"; a new bucket gets MonType HWHPSUMONITOR
                        ' and the legend "Health State".
                        Dim db As DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "PSUHEALTH")
                        If vb.IsNothing(db) = False Then
                            db.Val = tNetState
                            db.TextVal = tNetLastChangeString
                            db.DateTimeUTC = StatTime
                        Else
                            db = New DataBucket
                            db.Key = "PSUHEALTH"
                            db.Description = "Power Supply Health"
                            db.MonType = MonitorType.HWHPSUMONITOR
                            db.Val = tNetState
                            db.TextVal = tNetLastChangeString
                            db.DateTimeUTC = StatTime
                            db.Legend = "Health State"
                            snmpconf.DataBuckets.Add(db)
                        End If
                    Catch ex As Exception

                    End Try


                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = tNetState
                    snmpconf.LastTextValue = tNetLastChangeString
                Else
                    ' A Nothing reply is given the same status text as a missing snmpClient, so
                    ' StatusText alone does not tell the two cases apart. The sample still shows
                    ' DataLoss 100.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "SNMP Agent Not available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    Exit Sub
                End If
            Else
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Exit Sub
            End If
            Dim tFoundIndex As Integer = 0
            ' The threshold action is looked up under the "HWHPSUMONITOR_" prefix plus the monitor
            ' ID, matching the MonType name used for the bucket.
            tFoundIndex = LogMessageEventCollection.Find("HWHPSUMONITOR_" & snmpconf.MonitorID)
            If tFoundIndex >= 0 Then
                Dim tLogEvent As New mLogMessageEventAction
                tLogEvent = LogMessageEventCollection.Item(tFoundIndex)
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, tNetLastChangeString, Me.DeviceConfiguration, StatTime, tLogEvent)
            End If
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Same error handling as the other monitors: the error is logged, then status 0 is
            ' saved with the message, and any sample already stored for this poll stays.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_Dell_iDrac_PSU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Reads a temperature status code and uses the same 1-to-6 label table as the power supply
    ''' method. Results go into a "TEMPHEALTH" bucket and are checked against the "HWHTEMPMONITOR_"
    ''' action.
    ''' </summary>
    Public Sub MonitorSNMPHWH_Dell_iDrac_Temp(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim tNetState As Long = 0
        Dim tNetLastChangeString As String = ""
        Dim NetworkAgentID As String = ""
        Try
            NetworkAgentID = DeviceConfiguration.NetworkAgentID
            Dim snmpdata As PelbeVel.SNMP_Data
            If vb.IsNothing(snmpClient) = False Then


                ' The routing rule is the same: an empty agent ID means a direct query, otherwise
                ' the query goes through the network agent.
                If String.IsNullOrEmpty(NetworkAgentID) Then
                    snmpdata = snmpClient.getSNMPHWH_Dell_iDrac_Temp(Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_Dell_iDrac.NetworkAgent_getSNMPHWHDelliDrac_Temp(NetworkAgentID, Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                If vb.IsNothing(snmpdata) = False Then
                    ' A non-numeric reply throws at CLng and goes to the outer Catch before any
                    ' sample is stored.
                    tNetState = CLng(snmpdata.Value)
                    Select Case tNetState
                        Case 1
                            tNetLastChangeString = "Other"
                        Case 2
                            tNetLastChangeString = "Unknown"
                        Case 3
                            tNetLastChangeString = "Ok"
                        Case 4
                            tNetLastChangeString = "Non Critical"
                        Case 5
                            tNetLastChangeString = "Critical"
                        Case 6
                            tNetLastChangeString = "Non Receveable"

                    End Select
                    snmpconf.LastValue = tNetState
                    snmpconf.LastTextValue = tNetLastChangeString
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(tNetState), tNetLastChangeString, snmpdata.DataLoss, snmpdata.ResponseTime)
                    Try
                        ' A new "TEMPHEALTH" bucket gets MonType HWHTEMPMONITOR; an existing one
                        ' only has its value, text and time refreshed.
                        Dim db As DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TEMPHEALTH")
                        If vb.IsNothing(db) = False Then
                            db.Val = tNetState
                            db.TextVal = tNetLastChangeString
                            db.DateTimeUTC = StatTime
                        Else
                            db = New DataBucket
                            db.Key = "TEMPHEALTH"
                            db.Description = "Temperature Health"
                            db.MonType = MonitorType.HWHTEMPMONITOR
                            db.Val = tNetState
                            db.TextVal = tNetLastChangeString
                            db.DateTimeUTC = StatTime
                            db.Legend = "Health State"
                            snmpconf.DataBuckets.Add(db)
                        End If
                    Catch ex As Exception

                    End Try


                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = tNetState
                    snmpconf.LastTextValue = tNetLastChangeString
                Else
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    ' This method's text for a Nothing reply differs from the missing-client text
                    ' below, so the two cases can be told apart here.
                    snmpconf.StatusText = "SNMP Returned Nothing"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    Exit Sub
                End If
            Else
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Exit Sub
            End If
            Dim tFoundIndex As Integer = 0
            ' With no action under "HWHTEMPMONITOR_" plus the monitor ID, only the OK status set
            ' above is saved.
            tFoundIndex = LogMessageEventCollection.Find("HWHTEMPMONITOR_" & snmpconf.MonitorID)
            If tFoundIndex >= 0 Then
                Dim tLogEvent As New mLogMessageEventAction
                tLogEvent = LogMessageEventCollection.Item(tFoundIndex)
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, tNetLastChangeString, Me.DeviceConfiguration, StatTime, tLogEvent)
            End If
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_Dell_iDrac_Temp ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Reads a fan status code with the same 1-to-6 label table. Its bucket MonType is
    ''' SNMP_Poller_HW_IDRAC_FAN, while the threshold action is still looked up under the
    ''' "HWHFANMONITOR_" prefix.
    ''' </summary>
    Public Sub MonitorSNMPHWH_Dell_iDrac_FAN(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        Dim tNetState As Long = 0
        Dim tNetLastChangeString As String = ""
        Dim NetworkAgentID As String = ""
        Try
            NetworkAgentID = DeviceConfiguration.NetworkAgentID
            Dim snmpdata As PelbeVel.SNMP_Data
            If vb.IsNothing(snmpClient) = False Then


                If String.IsNullOrEmpty(NetworkAgentID) Then
                    snmpdata = snmpClient.getSNMPHWH_Dell_iDrac_FAN(Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_Dell_iDrac.NetworkAgent_getSNMPHWHDelliDrac_FAN(NetworkAgentID, Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                If vb.IsNothing(snmpdata) = False Then
                    ' For example, a reply of 4 gives "Non Critical", stored as 4.0 in the sample
                    ' and as the bucket value.
                    tNetState = CLng(snmpdata.Value)
                    Select Case tNetState
                        Case 1
                            tNetLastChangeString = "Other"
                        Case 2
                            tNetLastChangeString = "Unknown"
                        Case 3
                            tNetLastChangeString = "Ok"
                        Case 4
                            tNetLastChangeString = "Non Critical"
                        Case 5
                            tNetLastChangeString = "Critical"
                        Case 6
                            tNetLastChangeString = "Non Receveable"

                    End Select
                    snmpconf.LastValue = tNetState
                    snmpconf.LastTextValue = tNetLastChangeString
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(tNetState), tNetLastChangeString, snmpdata.DataLoss, snmpdata.ResponseTime)
                    Try
                        ' Key "FANHEALTH"; the lookup on snmpconf.DataBuckets decides between
                        ' refreshing the existing bucket and adding a new one.
                        Dim db As DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FANHEALTH")
                        If vb.IsNothing(db) = False Then
                            db.Val = tNetState
                            db.TextVal = tNetLastChangeString
                            db.DateTimeUTC = StatTime
                        Else
                            db = New DataBucket
                            db.Key = "FANHEALTH"
                            db.Description = "FAN Health"
                            db.MonType = MonitorType.SNMP_Poller_HW_IDRAC_FAN
                            db.Val = tNetState
                            db.TextVal = tNetLastChangeString
                            db.DateTimeUTC = StatTime
                            db.Legend = "Health State"
                            snmpconf.DataBuckets.Add(db)
                        End If
                    Catch ex As Exception

                    End Try


                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = tNetState
                    snmpconf.LastTextValue = tNetLastChangeString
                Else
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    ' A Nothing reply stores the gap sample with this text, which differs from the
                    ' missing-client text.
                    snmpconf.StatusText = "No Value return from device"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    Exit Sub
                End If
            Else
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Exit Sub
            End If
            Dim tFoundIndex As Integer = 0
            ' The key is the "HWHFANMONITOR_" prefix plus the monitor ID. The label, not the code,
            ' is passed to the string threshold check.
            tFoundIndex = LogMessageEventCollection.Find("HWHFANMONITOR_" & snmpconf.MonitorID)
            If tFoundIndex >= 0 Then
                Dim tLogEvent As New mLogMessageEventAction
                tLogEvent = LogMessageEventCollection.Item(tFoundIndex)
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, tNetLastChangeString, Me.DeviceConfiguration, StatTime, tLogEvent)
            End If
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' The method name in the error text lets error log entries be traced to the fan
            ' monitor.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_Dell_iDrac_FAN ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as the disk monitor, for a voltage health code kept in a VOLTAGEHEALTH bucket.
    ''' </summary>
    Public Sub MonitorSNMPHWH_Dell_iDrac_Voltage(snmpconf As PelbeVel.SNMPMonitorConfiguration, StatTime As Long)
        ' The code and label sit outside the Try so the threshold check after the If block can use
        ' them.
        Dim tNetState As Long = 0
        Dim tNetLastChangeString As String = ""
        Dim NetworkAgentID As String = ""
        Try
            NetworkAgentID = DeviceConfiguration.NetworkAgentID
            Dim snmpdata As PelbeVel.SNMP_Data
            If vb.IsNothing(snmpClient) = False Then


                If String.IsNullOrEmpty(NetworkAgentID) Then
                    snmpdata = snmpClient.getSNMPHWH_Dell_iDrac_Voltage(Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    ' Voltage readings follow the same direct-or-agent routing, using the voltage
                    ' variant of each query.
                    snmpdata = NetworkAgent_Dell_iDrac.NetworkAgent_getSNMPHWHDelliDrac_Voltage(NetworkAgentID, Me.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                If vb.IsNothing(snmpdata) = False Then
                    ' Codes 1 to 6 map with the same table as the power supply method. For
                    ' example, 6 gives the sixth label and 7 leaves the label empty.
                    tNetState = CLng(snmpdata.Value)
                    Select Case tNetState
                        Case 1
                            tNetLastChangeString = "Other"
                        Case 2
                            tNetLastChangeString = "Unknown"
                        Case 3
                            tNetLastChangeString = "Ok"
                        Case 4
                            tNetLastChangeString = "Non Critical"
                        Case 5
                            tNetLastChangeString = "Critical"
                        Case 6
                            tNetLastChangeString = "Non Receveable"

                    End Select
                    snmpconf.LastValue = tNetState
                    snmpconf.LastTextValue = tNetLastChangeString
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(tNetState), tNetLastChangeString, snmpdata.DataLoss, snmpdata.ResponseTime)
                    Try
                        Dim db As DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "VOLTAGEHEALTH")
                        ' As in the other monitors, the value, text and time are refreshed on an
                        ' existing bucket.
                        If vb.IsNothing(db) = False Then
                            db.Val = tNetState
                            db.TextVal = tNetLastChangeString
                            db.DateTimeUTC = StatTime
                        Else
                            db = New DataBucket
                            db.Key = "VOLTAGEHEALTH"
                            db.Description = "Voltage Health"
                            ' A new voltage bucket gets MonType SNMP_Poller_HW_IDRAC_Voltage,
                            ' while the threshold action below is looked up under the
                            ' "HWHVOLTAGEMONITOR_" prefix.
                            db.MonType = MonitorType.SNMP_Poller_HW_IDRAC_Voltage
                            db.Val = tNetState
                            db.TextVal = tNetLastChangeString
                            db.DateTimeUTC = StatTime
                            db.Legend = "Health State"
                            snmpconf.DataBuckets.Add(db)
                        End If
                    Catch ex As Exception

                    End Try


                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = tNetState
                    snmpconf.LastTextValue = tNetLastChangeString
                Else
                    ' As in the other four monitors, a missing reply stores a gap sample and
                    ' leaves the method before the threshold check.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No Value return from device"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                    Exit Sub
                End If
            Else
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Exit Sub
            End If
            ' This is reached only after a successful read.
            Dim tFoundIndex As Integer = 0
            ' A negative index means no action is configured for this monitor. Only then is the
            ' threshold handler skipped and the OK status saved unchanged.
            tFoundIndex = LogMessageEventCollection.Find("HWHVOLTAGEMONITOR_" & snmpconf.MonitorID)
            If tFoundIndex >= 0 Then
                Dim tLogEvent As New mLogMessageEventAction
                tLogEvent = LogMessageEventCollection.Item(tFoundIndex)
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, tNetLastChangeString, Me.DeviceConfiguration, StatTime, tLogEvent)
            End If
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' The error is reported with this method's name, then status 0 and the message are
            ' saved. Any sample or bucket change already made stays in place.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_Dell_iDrac_Voltage ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
End Class
