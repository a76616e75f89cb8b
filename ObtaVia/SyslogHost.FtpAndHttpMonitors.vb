' Runs FTP and HTTP checks for monitor configurations, or records results an agent has already
' collected, and turns each result into stored monitor state. Each method sets the configuration's
' Status, StatusText and LastTextValue from an SNMP_Data result and writes a data row with
' ServerDBLog.SNMP_AddMonitorData. When a log-message action exists under a key built from the
' monitor type and MonitorID, a threshold check runs and its returned configuration replaces the
' current one. The FTP and HTTPS certificate paths also keep named DataBuckets on the
' configuration current, creating a bucket the first time its key is missing. Every path ends by
' saving the configuration with SNMP_UpdateMonitorStatus, and the agent variants then also call
' UpdateSNMPMonitor.
Imports PelbeVel

Partial Public Class SyslogHost

    ''' <summary>
    ''' Tests an FTP endpoint directly with networkMonitors.FTPTest and records the outcome. A
    ''' passing test sets Status to 1 and a failing test sets it to 2, while an exception anywhere
    ''' in the body sets it to 0, so the three values tell success, test failure and processing
    ''' error apart.
    ''' </summary>
    Public Sub MonitorFTP(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Dim wqlFields() As String

        ' Replaced by the FTPTest result before it is read. The Finally block releases it.
        Dim newData As New SNMP_Data

        Try
            ' WQL holds comma-separated fields. wqlFields(0), wqlFields(1) and wqlFields(3) go to
            ' FTPTest, and wqlFields(2) is the SSL flag. Fewer than four fields, or an empty WQL,
            ' raises an exception here that the outer Catch turns into status 0.
            If Not String.IsNullOrEmpty(snmpconf.WQL) Then
                wqlFields = Split(snmpconf.WQL, ",")
            End If

            Dim act As mLogMessageEventAction

            Dim ssl As Boolean
            ' The comparison is exact and case-sensitive, and Split does not trim. For WQL
            ' "a,b,TRUE,c" ssl is True, but "a,b,true,c" or "a,b, TRUE,c" (leading space) both
            ' give False.
            If wqlFields(2) = "TRUE" Then
                ssl = True
            Else
                ssl = False
            End If

            ' OID goes in as the first argument, followed by fields 0 and 1, the ssl flag and
            ' field 3.
            newData = networkMonitors.FTPTest(snmpconf.OID, wqlFields(0), wqlFields(1), ssl, wqlFields(3))

            If newData.Status Then
                snmpconf.Status = 1
                snmpconf.StatusText = newData.StatusText
                ' LastTextValue joins the test's own text with a readable response time. The data
                ' row written next stores the fixed value 1 for success and the value's text form.
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                'Update Database
                ServerDBLog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)

                ' The action key is the literal prefix plus the monitor ID, so MonitorID 42 looks
                ' up "FTPMONITOR_42". The threshold check runs before the buckets are refreshed.
                ' Because its return value replaces snmpconf, the bucket updates and the final
                ' save act on the configuration it returns.
                act = LogMessageEventCollection.FindLogMessage("FTPMONITOR" & "_" & snmpconf.MonitorID)
                If Not IsNothing(act) Then
                    snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString, DeviceConfiguration, StatTime, act)
                End If

                ' Each bucket update has its own Try with an empty Catch. A failure while updating
                ' one bucket is swallowed, and the other bucket and the status save still run.
                Try
                    Dim b As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                    If Not IsNothing(b) Then
                        ' "Up" maps to 1 and "Down" to 0. Any other text leaves Val as it was on
                        ' an existing bucket, while TextVal below still takes the raw text.
                        Select Case newData.Value.ToString
                            Case "Up"
                                b.Val = 1
                            Case "Down"
                                b.Val = 0
                            Case Else
                        End Select

                        b.TextVal = newData.Value.ToString
                        b.DateTimeUTC = StatTime
                    Else
                        ' On the first run no PORTSTATE bucket exists, so one is built and
                        ' appended. Later runs find it through DataBucketKeyExist and update it in
                        ' place instead of adding another.
                        Dim newB As New DataBucket

                        newB.Key = "PORTSTATE"
                        newB.Description = "FTP Port State"
                        newB.MonType = MonitorType.ftp

                        ' Same mapping as for an existing bucket. For text other than "Up" or
                        ' "Down", Val keeps whatever a new DataBucket starts with.
                        Select Case newData.Value.ToString
                            Case "Up"
                                newB.Val = 1
                            Case "Down"
                                newB.Val = 0
                            Case Else
                        End Select

                        newB.TextVal = newData.Value.ToString
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "FTP Port State"

                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try

                Try
                    ' Val holds the raw millisecond figure for numeric use, and TextVal holds the
                    ' same figure formatted by getPrettyTimeFromMilliSeconds.
                    Dim b As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(b) Then
                        b.Val = newData.ResponseTime
                        b.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        b.DateTimeUTC = StatTime
                    Else
                        Dim newB As New DataBucket

                        newB.Key = "RESPONSETIME"
                        newB.Description = "FTP Connection Responsetime"
                        newB.MonType = MonitorType.ftp

                        newB.Val = newData.ResponseTime
                        newB.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "FTP Connection Responsetime"

                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try

                'Update config
                ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
            Else

                ' On a failed test StatusText becomes the fixed "Threshold Reached". LastTextValue
                ' still carries the test's own text and the response time. The data row written
                ' next uses 0 in place of 1.
                snmpconf.Status = 2
                snmpconf.StatusText = "Threshold Reached"
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)

                'Update Database
                ServerDBLog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)


                ' The threshold check uses the same key and also runs on failures, so a configured
                ' action is evaluated whatever the test result.
                act = LogMessageEventCollection.FindLogMessage("FTPMONITOR" & "_" & snmpconf.MonitorID)
                If Not IsNothing(act) Then
                    snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString, DeviceConfiguration, StatTime, act)
                End If

                ' The buckets are refreshed on failure as well, so PORTSTATE and RESPONSETIME
                ' always show the latest test rather than the last successful one.
                Try
                    Dim b As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                    If Not IsNothing(b) Then
                        Select Case newData.Value.ToString
                            Case "Up"
                                b.Val = 1
                            Case "Down"
                                b.Val = 0
                            Case Else
                        End Select

                        b.TextVal = newData.Value.ToString
                        b.DateTimeUTC = StatTime
                    Else
                        Dim newB As New DataBucket

                        newB.Key = "PORTSTATE"
                        newB.Description = "FTP Port State"
                        newB.MonType = MonitorType.ftp

                        Select Case newData.Value.ToString
                            Case "Up"
                                newB.Val = 1
                            Case "Down"
                                newB.Val = 0
                            Case Else
                        End Select

                        newB.TextVal = newData.Value.ToString
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "FTP Port State"

                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try

                Try
                    Dim b As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(b) Then
                        b.Val = newData.ResponseTime
                        b.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        b.DateTimeUTC = StatTime
                    Else
                        Dim newB As New DataBucket

                        newB.Key = "RESPONSETIME"
                        newB.Description = "FTP connection Responsetime"
                        newB.MonType = MonitorType.ftp

                        newB.Val = newData.ResponseTime
                        newB.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "FTP Connection Responsetime"

                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try
                'Update config
                ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            ' Reached on malformed WQL, a failing test call or a failing database write in the
            ' main body. The exception text goes into both status fields, and the configuration is
            ' still saved.
            RaiseEvent WriteToErrorLog("Error in MonitorFTP", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
        Finally
            ' Setting the parameter or local to Nothing affects only this method's reference. The
            ' caller's object is not changed.
            newData = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Records an FTP result that the caller supplies instead of running FTPTest, so no WQL is
    ''' parsed here. Status, data rows, threshold check and buckets follow MonitorFTP step for step.
    ''' Every path, including the Catch, follows the database save with UpdateSNMPMonitor.
    ''' </summary>
    Public Sub MonitorFTP_Agent(snmpconf As SNMPMonitorConfiguration, StatTime As Long, newData As SNMP_Data)
        Try
            ' newData must not be Nothing. Otherwise reading Status throws, and the Catch records
            ' the error with Status 0.
            If newData.Status Then
                snmpconf.Status = 1
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                'Update Database
                ServerDBLog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)

                Dim act As mLogMessageEventAction
                ' The "FTPMONITOR_" key is the same one MonitorFTP uses, so direct and agent-fed
                ' results for one MonitorID share the same action.
                act = LogMessageEventCollection.FindLogMessage("FTPMONITOR" & "_" & snmpconf.MonitorID)

                If Not IsNothing(act) Then
                    snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString, DeviceConfiguration, StatTime, act)
                End If

                Try
                    Dim b As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                    If Not IsNothing(b) Then
                        Select Case newData.Value.ToString
                            Case "Up"
                                b.Val = 1
                            Case "Down"
                                b.Val = 0
                            Case Else
                        End Select

                        b.TextVal = newData.Value.ToString
                        b.DateTimeUTC = StatTime
                    Else
                        Dim newB As New DataBucket

                        newB.Key = "PORTSTATE"
                        newB.Description = "FTP Port State"
                        newB.MonType = MonitorType.ftp

                        Select Case newData.Value.ToString
                            Case "Up"
                                newB.Val = 1
                            Case "Down"
                                newB.Val = 0
                            Case Else
                        End Select

                        newB.TextVal = newData.Value.ToString
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "FTP Port State"

                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try

                Try
                    Dim b As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(b) Then
                        b.Val = newData.ResponseTime
                        b.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        b.DateTimeUTC = StatTime
                    Else
                        Dim newB As New DataBucket

                        newB.Key = "RESPONSETIME"
                        newB.Description = "FTP Connection Responsetime"
                        newB.MonType = MonitorType.ftp

                        newB.Val = newData.ResponseTime
                        newB.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "FTP Connection Responsetime"

                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try

                'Update config
                ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
                ' UpdateSNMPMonitor is called only after SNMP_UpdateMonitorStatus has saved the
                ' configuration returned by any threshold check.
                UpdateSNMPMonitor(snmpconf)
            Else

                ' A failed agent result is recorded with Status 2 and "Threshold Reached", the
                ' same as a failed direct test.
                snmpconf.Status = 2
                snmpconf.StatusText = "Threshold Reached"
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)

                'Update Database
                ServerDBLog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)


                Dim act As mLogMessageEventAction
                act = LogMessageEventCollection.FindLogMessage("FTPMONITOR" & "_" & snmpconf.MonitorID)
                If Not IsNothing(act) Then
                    snmpconf = checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString, DeviceConfiguration, StatTime, act)
                End If


                Try
                    Dim b As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                    If Not IsNothing(b) Then
                        Select Case newData.Value.ToString
                            Case "Up"
                                b.Val = 1
                            Case "Down"
                                b.Val = 0
                            Case Else
                        End Select

                        b.TextVal = newData.Value.ToString
                        b.DateTimeUTC = StatTime
                    Else
                        Dim newB As New DataBucket

                        newB.Key = "PORTSTATE"
                        newB.Description = "FTP Port State"
                        newB.MonType = MonitorType.ftp

                        Select Case newData.Value.ToString
                            Case "Up"
                                newB.Val = 1
                            Case "Down"
                                newB.Val = 0
                            Case Else
                        End Select

                        newB.TextVal = newData.Value.ToString
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "FTP Port State"

                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try

                Try
                    Dim b As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(b) Then
                        b.Val = newData.ResponseTime
                        b.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        b.DateTimeUTC = StatTime
                    Else
                        Dim newB As New DataBucket

                        newB.Key = "RESPONSETIME"
                        newB.Description = "FTP connection Responsetime"
                        newB.MonType = MonitorType.ftp

                        newB.Val = newData.ResponseTime
                        newB.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "FTP Connection Responsetime"

                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try
                'Update config
                ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
                UpdateSNMPMonitor(snmpconf)
            End If
        Catch ex As Exception
            ' The error entry uses the same label as MonitorFTP.
            RaiseEvent WriteToErrorLog("Error in MonitorFTP", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
            ' The in-memory update runs even after an exception, so the Status 0 error state is
            ' passed on as well as saved.
            UpdateSNMPMonitor(snmpconf)
        Finally
            ' Clears only the local reference. The caller's SNMP_Data object is not changed.
            newData = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs an HTTP check against the address in OID through networkMonitors.HTTPTest, passing
    ''' 30000 as the third argument and optional credentials from WQL. Unlike the FTP methods it
    ''' touches no DataBuckets, and a failed test gives Status 0, not 2.
    ''' </summary>
    Public Sub MonitorHTTPGET_URL(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Dim newData As New SNMP_Data

        Dim act As mLogMessageEventAction
        Dim wqlFields() As String
        ' Credentials start empty, so any WQL that does not split into exactly two or three fields
        ' leads to a call with empty user name, password and domain.
        Dim userName As String = ""
        Dim password As String = ""
        Dim domain As String = ""
        Try
            If Not String.IsNullOrEmpty(snmpconf.WQL) Then
                wqlFields = Split(snmpconf.WQL, ",")
                If Not IsNothing(wqlFields) Then

                    If wqlFields.Length > 0 Then
                        ' "u,p" gives user name u and password p with an empty domain, and "u,p,d"
                        ' also sets domain d. A single field "u", or four fields, matches no case,
                        ' and all three stay empty.
                        Select Case wqlFields.Length
                            Case 2
                                userName = wqlFields(0)
                                password = wqlFields(1)
                            Case 3
                                userName = wqlFields(0)
                                password = wqlFields(1)
                                domain = wqlFields(2)
                        End Select
                        newData = networkMonitors.HTTPTest(WebProtocols.HTTP, snmpconf.OID, 30000, userName, password, domain)
                    Else
                        newData = networkMonitors.HTTPTest(WebProtocols.HTTP, snmpconf.OID, 30000, "", "", "")
                    End If

                End If
            Else
                ' With no WQL at all the test runs with empty credentials.
                newData = networkMonitors.HTTPTest(WebProtocols.HTTP, snmpconf.OID, 30000, "", "", "")
            End If

            If newData.Status Then
                snmpconf.Status = 1
                snmpconf.StatusText = newData.StatusText
                ' The data row written next stores CLng(newData.Value) as its number and the
                ' status text as its text. Value must convert to Long, or the Catch records the
                ' conversion error.
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                'Update Database
                ServerDBLog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CLng(newData.Value), newData.StatusText, newData.DataLoss, newData.ResponseTime)

                ' The HTTP action key is "HTTPMONITOR_" plus the MonitorID. This path uses
                ' checkMonitorThreshold with the whole result object, not the string-based check
                ' that the FTP methods use.
                act = LogMessageEventCollection.FindLogMessage("HTTPMONITOR" & "_" & snmpconf.MonitorID)

                If Not IsNothing(act) Then
                    snmpconf = checkMonitorThreshold(snmpconf, newData, DeviceConfiguration, StatTime, act)
                End If
                'Update config
                UpdateMonitorStatus(snmpconf)
                ' UpdateMonitorStatus runs before the database save here, which is the reverse of
                ' the agent methods' order of SNMP_UpdateMonitorStatus then UpdateSNMPMonitor.
                ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
            Else
                ' A failed HTTP test gets Status 0 and the test's own StatusText. Unlike the
                ' success branch it runs no threshold check.
                snmpconf.Status = 0
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                'Update Database
                ServerDBLog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CLng(newData.Value), newData.StatusText, newData.DataLoss, newData.ResponseTime)

                'Update config
                UpdateMonitorStatus(snmpconf)

                ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            ' The error handler saves only through ServerDBLog. It does not call
            ' UpdateMonitorStatus, unlike both normal branches.
            RaiseEvent WriteToErrorLog("Error in MonitorHTTPGET_URL", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
        Finally
            newData = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Records an HTTPS certificate result supplied by an agent. On success this method sets
    ''' Status to 1, StatusText to "OK" and LastTextValue to the agent's text, and the threshold
    ''' check may then change them.
    ''' </summary>
    Public Sub MonitorHTTPSCertificate_URL_Agent(snmpconf As SNMPMonitorConfiguration, StatTime As Long, newData As SNMP_Data)
        Try


            ' On failure none of the buckets are touched, so EXPIRYDAYS and RESPONSETIME keep the
            ' values from the last successful result.
            If newData.Status Then
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastTextValue = newData.StatusText
                'Update Database
                ServerDBLog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newData.Value, newData.StatusText, newData.DataLoss, newData.ResponseTime)


                Try

                    ' Val keeps the day count for threshold use, and TextVal turns it into a
                    ' sentence. A Value of 30 gives "The Certificate Expire in 30 Days".
                    Dim db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "EXPIRYDAYS")
                    If Not IsNothing(db) Then
                        db.Val = newData.Value

                        db.TextVal = "The Certificate Expire in " & CStr(newData.Value) & " Days"

                        db.DateTimeUTC = StatTime
                    Else
                        ' Created once, on the first successful result for this configuration.
                        ' Later results find it by the "EXPIRYDAYS" key and update it in place.
                        Dim newB As New DataBucket

                        newB.Key = "EXPIRYDAYS"
                        newB.Description = "HTTP/SSL Certificate Expire Days"
                        newB.MonType = MonitorType.HTTPSCertificate
                        newB.Val = newData.Value
                        newB.TextVal = "The Certificate Expire in " & CStr(newData.Value) & " Days"
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "Expiry Days"
                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try

                Try

                    ' Keeps the raw milliseconds in Val and the formatted time in TextVal, with
                    ' the same first-run creation as the expiry bucket.
                    Dim db As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(db) Then
                        db.Val = newData.ResponseTime
                        db.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        db.DateTimeUTC = StatTime
                    Else
                        Dim newB As New DataBucket

                        newB.Key = "RESPONSETIME"
                        newB.Description = "HTTP/SSL Connection Responsetime"
                        newB.MonType = MonitorType.HTTPSCertificate
                        newB.Val = newData.ResponseTime
                        newB.TextVal = mdSyslogFunctions.getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        newB.DateTimeUTC = StatTime
                        newB.Legend = "HTTP/SSL Connection Responsetime"
                        snmpconf.DataBuckets.Add(newB)
                    End If
                Catch ex As Exception
                End Try

                Dim i As Integer = 0

                ' Find returns an index, and any negative value means no action is registered
                ' under "HTTPSCERTMONITOR_" plus the MonitorID. Here the threshold check runs
                ' after both buckets are refreshed, the reverse of the FTP order.
                i = LogMessageEventCollection.Find("HTTPSCERTMONITOR" & "_" & snmpconf.MonitorID)
                If i >= 0 Then
                    Dim act As New mLogMessageEventAction
                    act = LogMessageEventCollection.Item(i)
                    snmpconf = checkMonitorThreshold(snmpconf, newData, DeviceConfiguration, StatTime, act)
                End If
                'Update config

                ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
                UpdateSNMPMonitor(snmpconf)
            Else
                ' A failed certificate result is recorded with Status 0 and the fixed StatusText
                ' "Monitor Down". The agent's text is kept in LastTextValue.
                snmpconf.Status = 0
                snmpconf.StatusText = "Monitor Down"
                snmpconf.LastTextValue = newData.StatusText
                'Update Database
                ServerDBLog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newData.Value, newData.StatusText, newData.DataLoss, newData.ResponseTime)
                'Update config
                ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
                UpdateSNMPMonitor(snmpconf)
            End If
        Catch ex As Exception
            ' Errors set the same "Monitor Down" text as a failed result, and the exception
            ' message goes into LastTextValue. The configuration is then both saved and passed to
            ' UpdateSNMPMonitor.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_Custom", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = "Monitor Down"
            snmpconf.LastTextValue = ex.Message
            ServerDBLog.SNMP_UpdateMonitorStatus(snmpconf)
            UpdateSNMPMonitor(snmpconf)
        Finally
            newData = Nothing
        End Try
    End Sub


End Class
