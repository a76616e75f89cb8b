' Runs LDAP bind checks for monitor configurations and records each outcome. Both methods choose
' an anonymous or a credentialed bind from the monitor's OID text. They call
' networkMonitors.LDAPTest against the device address that INET_NTOA turns into text. The result
' is then mapped onto the configuration's status and text, a history row, the PORTSTATE data
' bucket and an optional event threshold check. Both methods read the class's DeviceConfiguration
' and LogMessageEventCollection, and each successful path writes
' ServerDBlog.SNMP_UpdateMonitorStatus last, so the stored status includes whatever the threshold
' check changed. The _Agent variant takes a result from its caller and processes it unchanged when
' the OID matches neither bind mode.
Imports PelbeVel
Imports PelbeVel.mdSyslogFunctions
Imports ObtaVia.mdDefaults
Imports FGLogging
Imports FGdbLogging
Imports FGReport
Imports ObtaVia.mdAddOn
Imports NSSnmpInfo
Imports PelbeVel.mdRegex
Imports NSSWRemoteFileGenerel.mdActive_passiveFTP
Imports NSFTPUploader
Imports ObtaVia.mdDatabaseFunctions
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports ObtaVia.mdTrapRelated
Imports FGAlerter

Partial Public Class SyslogHost
    '********************************
    '*realted to hosts
    '*********************************
    '*******************************

    Public Sub MonitorLDAPConnect(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        ' NewData starts as an empty SNMP_Data, not Nothing. When the OID matches neither case, or
        ' a Microsoft AD precondition fails, this empty object reaches the result handling below,
        ' and its default MonitorStatus decides which path runs.
        Dim NewData As New SNMP_Data
        Try
            ' OID holds a bind mode name here rather than an object identifier, and matching is by
            ' exact text.
            Select Case snmpconf.OID
                Case "Anonymous LDAP"
                    ' An empty user and password request an anonymous bind.
                    NewData = networkMonitors.LDAPTest(INET_NTOA(snmpconf.Device), 10, "", "")

                Case "Microsoft AD"
                    ' The bind reuses the device-wide WMI credential, so an AD check is only
                    ' attempted when WMI is enabled for the device and a credential object exists.
                    If DeviceConfiguration.WMIEnable Then
                        If Not IsNothing(DeviceConfiguration.CredentialWMI) Then
                            ' In Visual Basic, comparing a string to Nothing with = also matches
                            ' an empty string. The bind is therefore skipped only when both user
                            ' name and password are empty or unset; either one alone is enough to
                            ' proceed.
                            If Not (DeviceConfiguration.CredentialWMI.Username = Nothing And DeviceConfiguration.CredentialWMI.Password = Nothing) Then
                                ' A non-empty domain is joined in down-level form. For example,
                                ' domain CORP and user svc are sent as CORP\svc.
                                If Not (DeviceConfiguration.CredentialWMI.Domain = Nothing Or DeviceConfiguration.CredentialWMI.Domain = String.Empty) Then
                                    NewData = networkMonitors.LDAPTest(INET_NTOA(snmpconf.Device), 10, DeviceConfiguration.CredentialWMI.Domain + "\" + DeviceConfiguration.CredentialWMI.Username, DeviceConfiguration.CredentialWMI.Password)
                                Else
                                    ' Without a domain, the stored user name is sent as it is.
                                    NewData = networkMonitors.LDAPTest(INET_NTOA(snmpconf.Device), 10, DeviceConfiguration.CredentialWMI.Username, DeviceConfiguration.CredentialWMI.Password)
                                End If
                                If Not (DeviceConfiguration.CredentialWMI.Domain = Nothing Or DeviceConfiguration.CredentialWMI.Domain = String.Empty) Then
                                    If DeviceConfiguration.CredentialWMI.Domain = "." Then
                                    End If
                                End If
                            End If
                        End If
                    End If
            End Select
            ' For the Microsoft AD branch LDAPTest replaces NewData, so this guard covers a
            ' Nothing returned from the test.
            If Not IsNothing(NewData) Then
                ' MonitorStatus tells whether the test produced a usable result. Status then tells
                ' whether the service was judged healthy.
                If NewData.MonitorStatus = True Then
                    If NewData.Status Then
                        ' Status 1 marks the monitor healthy. The branch below sets 0 but
                        ' otherwise runs the same recording steps.
                        snmpconf.Status = 1
                        snmpconf.StatusText = NewData.StatusText
                        ' The display text appends a readable response time produced by
                        ' getPrettyTimeFromMilliSeconds from the millisecond value.
                        snmpconf.LastTextValue = NewData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(NewData.ResponseTime)

                        ' The Value text maps to a numeric history value: "Up" becomes 1 and
                        ' "Down" becomes 0. Any other text writes no history row for this run.
                        Select Case NewData.Value.ToString
                            Case "Up"
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, NewData.Value.ToString, NewData.DataLoss, NewData.ResponseTime)
                            Case "Down"
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, NewData.Value.ToString, NewData.DataLoss, NewData.ResponseTime)
                        End Select
                        ' Bucket errors are swallowed here, so they cannot skip the threshold
                        ' check and status write that follow.
                        Try
                            ' An existing PORTSTATE bucket is updated in place, so the list keeps
                            ' one such bucket per monitor instead of growing each run.
                            Dim chk = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                            If Not IsNothing(chk) Then
                                ' A Value other than Up or Down leaves the previous Val, while
                                ' TextVal and the timestamp are still refreshed.
                                Select Case NewData.Value.ToString
                                    Case "Up"
                                        chk.Val = 1
                                    Case "Down"
                                        chk.Val = 0
                                End Select
                                chk.TextVal = NewData.Value.ToString
                                chk.DateTimeUTC = StatTime
                            Else
                                ' On the first run a bucket is created. If Value is neither Up nor
                                ' Down, Val keeps the DataBucket default.
                                Dim bckt As New DataBucket()
                                bckt.Key = "PORTSTATE"
                                bckt.Description = "LDAP Service State"
                                bckt.MonType = MonitorType.LDAP
                                Select Case NewData.Value.ToString
                                    Case "Up"
                                        bckt.Val = 1
                                    Case "Down"
                                        bckt.Val = 0
                                End Select
                                bckt.TextVal = NewData.Value.ToString
                                bckt.DateTimeUTC = StatTime
                                bckt.Legend = "LDAP Service State"
                                snmpconf.DataBuckets.Add(bckt)
                            End If

                        Catch ex As Exception

                        End Try
                        Dim Entry_Pos As Integer = 0
                        ' Event actions are keyed by monitor ID; for example, MonitorID 42 looks
                        ' up "LDAPMONITOR_42". A negative position means no action is configured,
                        ' and the threshold check is skipped.
                        Entry_Pos = LogMessageEventCollection.Find("LDAPMONITOR_" & snmpconf.MonitorID)

                        If Not Entry_Pos < 0 Then
                            Dim evt As New mLogMessageEventAction
                            ' The freshly constructed action is immediately replaced by the stored
                            ' entry.
                            evt = LogMessageEventCollection.Item(Entry_Pos)
                            ' The configuration returned by the threshold check replaces snmpconf,
                            ' so its changes are what the next line persists.
                            snmpconf = checkStringBasedMonitorThreshold(snmpconf, NewData.Value.ToString, DeviceConfiguration, StatTime, evt)
                        End If
                        ' Persisting comes last so the saved status reflects both the test result
                        ' and the threshold evaluation.
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Else
                        ' The test ran but judged the service unhealthy, so status is 0. History,
                        ' bucket and threshold steps still run, so Value still drives the recorded
                        ' state and any event action.
                        snmpconf.Status = 0
                        snmpconf.StatusText = NewData.StatusText
                        snmpconf.LastTextValue = NewData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(NewData.ResponseTime)

                        Select Case NewData.Value.ToString
                            Case "Up"
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, NewData.Value.ToString, NewData.DataLoss, NewData.ResponseTime)
                            Case "Down"
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, NewData.Value.ToString, NewData.DataLoss, NewData.ResponseTime)
                        End Select
                        ' As in the healthy branch, a failure while maintaining the bucket is
                        ' ignored so the status write still happens.
                        Try
                            Dim chk = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                            If Not IsNothing(chk) Then
                                Select Case NewData.Value.ToString
                                    Case "Up"
                                        chk.Val = 1
                                    Case "Down"
                                        chk.Val = 0
                                End Select
                                chk.TextVal = NewData.Value.ToString
                                chk.DateTimeUTC = StatTime
                            Else
                                Dim bckt As New DataBucket()
                                bckt.Key = "PORTSTATE"
                                bckt.Description = "LDAP Service State"
                                bckt.MonType = MonitorType.LDAP
                                Select Case NewData.Value.ToString
                                    Case "Up"
                                        bckt.Val = 1
                                    Case "Down"
                                        bckt.Val = 0
                                End Select
                                bckt.TextVal = NewData.Value.ToString
                                bckt.DateTimeUTC = StatTime
                                bckt.Legend = "LDAP Service State"
                                snmpconf.DataBuckets.Add(bckt)
                            End If
                        Catch ex As Exception

                        End Try
                        Dim Entry_Pos As Integer = 0
                        ' The same "LDAPMONITOR_" key lookup applies, so a configured action sees
                        ' unhealthy results as well as healthy ones.
                        Entry_Pos = LogMessageEventCollection.Find("LDAPMONITOR_" & snmpconf.MonitorID)

                        If Not Entry_Pos < 0 Then
                            Dim evt As New mLogMessageEventAction
                            evt = LogMessageEventCollection.Item(Entry_Pos)
                            snmpconf = checkStringBasedMonitorThreshold(snmpconf, NewData.Value.ToString, DeviceConfiguration, StatTime, evt)
                        End If

                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                Else
                    'Errors
                    RaiseEvent WriteToErrorLog("Error in MonitorSNMP_LDAPConnection", NewData.StatusText)
                    ' A failed test records only status 0 and the reported text. It writes no
                    ' history row, leaves the bucket untouched and runs no threshold check.
                    snmpconf.Status = 0
                    snmpconf.StatusText = NewData.StatusText
                    snmpconf.LastTextValue = NewData.StatusText

                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            End If
        Catch ex As Exception
            ' Any exception lands here, including ToString on a Value of Nothing. The monitor is
            ' then saved as status 0 with the exception message as its text.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_LDAPConnection", ex.Message)

            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Finally
            ' This only clears the local reference; nothing already saved is affected.
            NewData = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' newData is passed ByVal, so reassigning it here never changes the caller's variable. For an
    ''' OID matching neither case, the caller's result is processed as supplied.
    ''' </summary>
    Public Sub MonitorLDAPConnect_Agent(snmpconf As SNMPMonitorConfiguration, StatTime As Long, ByVal newData As SNMP_Data)
        Try
            Select Case snmpconf.OID
                Case "Anonymous LDAP"
                    ' Same anonymous bind as in MonitorLDAPConnect; the returned result replaces
                    ' whatever the caller passed.
                    newData = networkMonitors.LDAPTest(INET_NTOA(snmpconf.Device), 10, "", "")

                Case "Microsoft AD"
                    ' As above, an AD bind needs WMI enabled and a credential object. Otherwise
                    ' the caller's newData is kept and processed instead.
                    If DeviceConfiguration.WMIEnable Then
                        If Not IsNothing(DeviceConfiguration.CredentialWMI) Then
                            If Not (DeviceConfiguration.CredentialWMI.Username = Nothing And DeviceConfiguration.CredentialWMI.Password = Nothing) Then
                                If Not (DeviceConfiguration.CredentialWMI.Domain = Nothing Or DeviceConfiguration.CredentialWMI.Domain = String.Empty) Then
                                    ' The domain is joined in the same down-level form, e.g.
                                    ' CORP\svc.
                                    newData = networkMonitors.LDAPTest(INET_NTOA(snmpconf.Device), 10, DeviceConfiguration.CredentialWMI.Domain + "\" + DeviceConfiguration.CredentialWMI.Username, DeviceConfiguration.CredentialWMI.Password)
                                Else
                                    newData = networkMonitors.LDAPTest(INET_NTOA(snmpconf.Device), 10, DeviceConfiguration.CredentialWMI.Username, DeviceConfiguration.CredentialWMI.Password)
                                End If
                                If Not (DeviceConfiguration.CredentialWMI.Domain = Nothing Or DeviceConfiguration.CredentialWMI.Domain = String.Empty) Then
                                    If DeviceConfiguration.CredentialWMI.Domain = "." Then
                                    End If
                                End If
                            End If
                        End If
                    End If
            End Select
            ' A Nothing result, whether passed in or returned from the test, skips all recording,
            ' so no status is written for this run.
            If Not IsNothing(newData) Then
                If newData.MonitorStatus = True Then
                    If newData.Status Then
                        ' Healthy results set status 1 and follow the same recording sequence as
                        ' the non-agent method.
                        snmpconf.Status = 1
                        snmpconf.StatusText = newData.StatusText
                        snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)

                        ' "Up" stores 1 and "Down" stores 0; other text writes no history row.
                        Select Case newData.Value.ToString
                            Case "Up"
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)
                            Case "Down"
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)
                        End Select
                        Try
                            ' The single PORTSTATE bucket is reused when present, keeping one per
                            ' monitor.
                            Dim chk = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                            If Not IsNothing(chk) Then
                                Select Case newData.Value.ToString
                                    Case "Up"
                                        chk.Val = 1
                                    Case "Down"
                                        chk.Val = 0
                                End Select
                                chk.TextVal = newData.Value.ToString
                                chk.DateTimeUTC = StatTime
                            Else
                                Dim bckt As New DataBucket()
                                bckt.Key = "PORTSTATE"
                                bckt.Description = "LDAP Service State"
                                bckt.MonType = MonitorType.LDAP
                                Select Case newData.Value.ToString
                                    Case "Up"
                                        bckt.Val = 1
                                    Case "Down"
                                        bckt.Val = 0
                                End Select
                                bckt.TextVal = newData.Value.ToString
                                bckt.DateTimeUTC = StatTime
                                bckt.Legend = "LDAP Service State"
                                snmpconf.DataBuckets.Add(bckt)
                            End If

                        Catch ex As Exception

                        End Try
                        Dim Entry_Pos As Integer = 0
                        ' Threshold evaluation runs only when an event action is registered under
                        ' "LDAPMONITOR_" plus the monitor ID.
                        Entry_Pos = LogMessageEventCollection.Find("LDAPMONITOR_" & snmpconf.MonitorID)

                        If Not Entry_Pos < 0 Then
                            Dim evt As New mLogMessageEventAction
                            evt = LogMessageEventCollection.Item(Entry_Pos)
                            ' The configuration returned by the check replaces snmpconf before it
                            ' is persisted.
                            snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString, DeviceConfiguration, StatTime, evt)
                        End If
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Else
                        ' An unhealthy result still records history, the bucket and the threshold
                        ' check, with status 0.
                        snmpconf.Status = 0
                        snmpconf.StatusText = newData.StatusText
                        snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)

                        ' Unlike the other branches, Value is compared here without ToString, so
                        ' the match follows Value's own type.
                        Select Case newData.Value
                            Case "Up"
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)
                            Case "Down"
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)
                        End Select
                        Try
                            ' Bucket maintenance failures are ignored so the status write below
                            ' still runs.
                            Dim chk = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                            If Not IsNothing(chk) Then
                                Select Case newData.Value.ToString
                                    Case "Up"
                                        chk.Val = 1
                                    Case "Down"
                                        chk.Val = 0
                                End Select
                                chk.TextVal = newData.Value.ToString
                                chk.DateTimeUTC = StatTime
                            Else
                                Dim bckt As New DataBucket()
                                bckt.Key = "PORTSTATE"
                                bckt.Description = "LDAP Service State"
                                bckt.MonType = MonitorType.LDAP
                                Select Case newData.Value.ToString
                                    Case "Up"
                                        bckt.Val = 1
                                    Case "Down"
                                        bckt.Val = 0
                                End Select
                                bckt.TextVal = newData.Value.ToString
                                bckt.DateTimeUTC = StatTime
                                bckt.Legend = "LDAP Service State"
                                snmpconf.DataBuckets.Add(bckt)
                            End If
                        Catch ex As Exception

                        End Try
                        Dim Entry_Pos As Integer = 0
                        Entry_Pos = LogMessageEventCollection.Find("LDAPMONITOR_" & snmpconf.MonitorID)

                        If Not Entry_Pos < 0 Then
                            Dim evt As New mLogMessageEventAction
                            evt = LogMessageEventCollection.Item(Entry_Pos)
                            ' The check may change the configuration, which is why its return
                            ' value is assigned back before saving.
                            snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString, DeviceConfiguration, StatTime, evt)
                        End If

                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                Else
                    'Errors
                    RaiseEvent WriteToErrorLog("Error in MonitorSNMP_LDAPConnection", newData.StatusText)
                    ' A result the test marked unusable is saved as status 0 with its text only;
                    ' no history row or bucket update is made.
                    snmpconf.Status = 0
                    snmpconf.StatusText = newData.StatusText
                    snmpconf.LastTextValue = newData.StatusText

                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            End If
        Catch ex As Exception
            ' Exceptions from the test or from the recording steps are logged, and the monitor is
            ' saved as status 0 with the message.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_LDAPConnection", ex.Message)

            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Finally
            ' Clearing the ByVal parameter does not affect the caller's reference.
            newData = Nothing
        End Try
    End Sub

End Class
