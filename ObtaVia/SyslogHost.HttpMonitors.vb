' Runs HTTP and HTTPS checks for configured monitors and records each result on the shared
' SyslogHost state and in ServerDBlog. Three methods run the probe themselves through
' networkMonitors, reading comma-separated parameters from the WQL field and the target from OID.
' The two agent methods instead receive an SNMP_Data result that was already filled in. Every path
' sets Status, StatusText and LastTextValue, writes a data row with SNMP_AddMonitorData, runs
' checkMonitorThreshold when a log-message action keyed by a prefix plus MonitorID exists, and
' then persists with SNMP_UpdateMonitorStatus. Exceptions go to WriteToErrorLog and set the
' monitor to status 0 with the exception message as its text.
Imports System.ServiceProcess
Imports System.Management
Imports PelbeVel

Partial Public Class SyslogHost


#Region "Monitors"


#Region "HTTP Monitor section old Element"
    ''' <summary>
    ''' Checks the certificate of the URL in OID. WQL holds three or four comma-separated values.
    ''' The first three are passed to CheckCertificateExpiry unchanged, and an optional fourth value
    ''' is the port. For example, "a,b,c,8443" probes port 8443, while "a,b,c" falls back to port
    ''' 443.
    ''' </summary>
    Public Sub MonitorHTTPSCertificate_URL(ByVal snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        ' Starts as a fresh SNMP_Data so the status test below still has an object when no probe
        ' runs, which happens when WQL splits into something other than three or four parts.
        Dim newData As New SNMP_Data
        Try
            If Not String.IsNullOrEmpty(snmpconf.WQL) Then
                Dim mset As String() = Split(snmpconf.WQL, ",")
                If Not IsNothing(mset) Then
                    If (mset.Length = 3) Then

                        newData = networkMonitors.CheckCertificateExpiry(snmpconf.OID, 443, mset(0), mset(1), mset(2), 30000)
                    ElseIf (mset.Length = 4) Then
                        ' CInt throws on a non-numeric fourth value, so the monitor ends up in the
                        ' Catch block with status 0 and the conversion message.
                        newData = networkMonitors.CheckCertificateExpiry(snmpconf.OID, CInt(mset(3)), mset(0), mset(1), mset(2), 30000)
                    End If
                End If
            Else
                ' An empty WQL passes empty strings for all three values and uses a 10000 ms
                ' timeout instead of the 30000 ms used above.
                newData = networkMonitors.CheckCertificateExpiry(snmpconf.OID, 443, "", "", "", 10000)
            End If

            ' On success StatusText is fixed to "OK", and the probe's own text is kept in
            ' LastTextValue instead.
            If newData.Status Then
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastTextValue = newData.StatusText
                snmpconf.LastValue = newData.Value
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newData.Value, newData.StatusText, newData.DataLoss, newData.ResponseTime)

                ' The threshold check runs only when a log-message action is registered under
                ' "HTTPSCERTMONITOR_" plus MonitorID. checkMonitorThreshold returns the
                ' configuration that gets persisted, so it has to run before
                ' SNMP_UpdateMonitorStatus.
                Dim LogMessageAction = LogMessageEventCollection.FindLogMessage("HTTPSCERTMONITOR_" & snmpconf.MonitorID)
                If Not IsNothing(LogMessageAction) Then
                    snmpconf = checkMonitorThreshold(snmpconf, newData, DeviceConfiguration, StatTime, LogMessageAction)
                End If
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

            Else
                ' On failure the value fields are cleared, but a data row is still written so the
                ' history records the failed poll. No threshold check runs on this path.
                snmpconf.Status = 0
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = ""
                snmpconf.LastValue = 0.0
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CLng(newData.Value), newData.StatusText, newData.DataLoss, newData.ResponseTime)
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

            End If


        Catch ex As Exception
            ' The Catch block updates status only and writes no data row, so a poll that throws
            ' leaves a gap in the history.
            RaiseEvent WriteToErrorLog("Error in MonitorHTTPSCertificate_URL", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Finally
            ' Clearing the local reference has no effect on snmpconf, which the caller still
            ' holds.
            newData = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Runs an HTTPS request against OID with a 30000 ms timeout. A non-empty WQL must split into
    ''' at least three values; fewer parts make the index access throw into the Catch, and any extra
    ''' parts are ignored.
    ''' </summary>
    Public Sub MonitorHTTPSGET_URL(ByVal snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Dim newData As New SNMP_Data
        Try
            If Not String.IsNullOrEmpty(snmpconf.WQL) Then
                Dim mset As String() = Split(snmpconf.WQL, ",")

                If Not IsNothing(mset) Then
                    newData = networkMonitors.HTTPTest(WebProtocols.HTTPS, snmpconf.OID, 30000, mset(0), mset(1), mset(2))
                End If
            Else
                newData = networkMonitors.HTTPTest(WebProtocols.HTTPS, snmpconf.OID, 30000, "", "", "")
            End If

            If newData.Status Then
                snmpconf.Status = 1
                snmpconf.StatusText = newData.StatusText
                ' LastTextValue combines the status text with the formatted response time, and the
                ' failure branch builds it the same way.
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CLng(newData.Value), newData.StatusText, newData.DataLoss, newData.ResponseTime)


                ' The prefix "HTTPSMONITOR_" is also used by MonitorHTTPSGET_URL_Agent, so both
                ' methods look up the same action for the same MonitorID.
                Dim LogMessageAction = LogMessageEventCollection.FindLogMessage("HTTPSMONITOR_" & snmpconf.MonitorID)
                If Not IsNothing(LogMessageAction) Then
                    snmpconf = checkMonitorThreshold(snmpconf, newData, DeviceConfiguration, StatTime, LogMessageAction)
                End If
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)


            Else
                snmpconf.Status = 0
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CLng(newData.Value), newData.StatusText, newData.DataLoss, newData.ResponseTime)
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

            End If


        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorHTTPSGET_URL", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)


        Finally
            newData = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Queries a JSON value over HTTP or HTTPS. WQL needs at least five values: values 0–2 and 4
    ''' are passed to HTTPQueryJson, and value 3 selects the protocol. An empty WQL runs no query,
    ''' so the outcome depends only on the default SNMP_Data.
    ''' </summary>
    Public Sub MonitorHTTPJSON_URL(ByVal snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Dim newData As New SNMP_Data
        Try
            If Not String.IsNullOrEmpty(snmpconf.WQL) Then
                Dim mset As String() = Split(snmpconf.WQL, ",")

                If Not IsNothing(mset) Then
                    Dim useprot As WebProtocols
                    ' The match is case-sensitive. Any value other than "HTTP" or "HTTPS" leaves
                    ' useprot at the enum's zero value.
                    Select Case mset(3)
                        Case "HTTP"
                            useprot = WebProtocols.HTTP
                        Case "HTTPS"
                            useprot = WebProtocols.HTTPS
                    End Select
                    newData = networkMonitors.HTTPQueryJson(useprot, snmpconf.OID, 30000, mset(0), mset(1), mset(2), mset(4))
                End If

            End If

            If newData.Status Then
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                ' LastTextValue takes the raw value here; the delta branch below overwrites it
                ' with the computed delta.
                snmpconf.LastTextValue = CStr(newData.Value)

                If IsNumeric(newData.Value) Then
                    ' Delta monitors report the change between polls rather than the raw counter.
                    ' For counters of 100 and then 150, the first poll stores 100 as the baseline
                    ' and reports 0 as "Calculating". The second poll reports
                    ' CalcDeltaNumeric(100, 150) and stores 150 as the new baseline.
                    If snmpconf.DataType = MonitorDataType.Delta Then
                        ' Do the Calculation for the delta if it is a counter

                        If snmpconf.RunFirstTime = False Then
                            ' RunFirstTime False means no baseline exists yet. This poll only
                            ' records one and sets the flag, so the next poll takes the Else
                            ' branch.
                            snmpconf.OldCounterValue = newData.Value
                            snmpconf.OldTimestampValue = StatTime
                            snmpconf.OldCounterStrValue = CStr(newData.Value)
                            snmpconf.LastValue = 0
                            ' newData.Value is replaced with the reported value so that the data
                            ' row and checkMonitorThreshold see the delta rather than the raw
                            ' counter.
                            newData.Value = snmpconf.LastValue

                            snmpconf.LastTextValue = "0"
                            snmpconf.StatusText = "Calculating"
                            snmpconf.RunFirstTime = True
                        Else
                            ' The delta has to be computed before OldCounterValue is overwritten
                            ' with the new reading; swapping these steps would always compare the
                            ' reading with itself.
                            snmpconf.LastValue = CalcDeltaNumeric(snmpconf.OldCounterValue, newData.Value)
                            snmpconf.LastTextValue = snmpconf.LastValue.ToString
                            snmpconf.OldCounterValue = newData.Value
                            snmpconf.OldTimestampValue = StatTime
                            snmpconf.OldCounterStrValue = newData.Value.ToString
                            newData.Value = snmpconf.LastValue

                        End If

                    Else
                        snmpconf.LastValue = newData.Value
                    End If
                Else
                    ' A non-numeric reading stores 0 as LastValue while LastTextValue keeps the
                    ' text taken above.
                    snmpconf.LastValue = 0
                End If

                ' Numeric readings pass LastValue as both the value and the text argument.
                ' Non-numeric readings store 1 as the value and carry the reading in the text
                ' argument.
                If IsNumeric(newData.Value) Then
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, snmpconf.LastValue, snmpconf.LastValue, newData.DataLoss, newData.ResponseTime)
                Else
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, CStr(newData.Value), newData.DataLoss, newData.ResponseTime)
                End If

                ' The threshold action for JSON monitors is looked up under "HTTPJSONMONITOR_"
                ' plus MonitorID.
                Dim LogMessageAction = LogMessageEventCollection.FindLogMessage("HTTPJSONMONITOR_" & snmpconf.MonitorID)
                If Not IsNothing(LogMessageAction) Then
                    snmpconf = checkMonitorThreshold(snmpconf, newData, DeviceConfiguration, StatTime, LogMessageAction)
                End If
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

            Else
                snmpconf.Status = 0
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = ""
                snmpconf.LastValue = 0.0
                If IsNumeric(newData.Value) Then
                End If

                ' CLng converts the value for the data row, so a value that cannot be converted
                ' sends this poll into the Catch block.
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CLng(newData.Value), newData.StatusText, newData.DataLoss, newData.ResponseTime)
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)


            End If


        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorHTTPJSON_URL", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)


        Finally
            newData = Nothing
        End Try

    End Sub

#End Region

#Region "HTTP Monitor section new fw Element"

    ''' <summary>
    ''' Records an HTTP result that was produced elsewhere; no probe runs here. On success it also
    ''' refreshes three data buckets on the configuration, each inside its own Try. A failure in one
    ''' bucket is dropped silently and does not stop the others or the status update.
    ''' </summary>
    Public Sub MonitorHTTPGET_URL_Agent(ByVal snmpconf As SNMPMonitorConfiguration, StatTime As Long, newData As SNMP_Data)

        Try

            If newData.Status Then


                snmpconf.Status = 1
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newData.Value, newData.StatusText, newData.DataLoss, newData.ResponseTime)

                Try


                    Dim outputHistoryPort As String = "PORTSTATE"
                    ' DataBucketKeyExist is used as a lookup by key that yields Nothing when the
                    ' key is absent. The existing bucket is then updated in place, or a new one is
                    ' appended, which keeps one bucket per key.
                    Dim datapointObj As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, outputHistoryPort)

                    If Not IsNothing(datapointObj) Then
                        ' PORTSTATE is always 1/"Up" here. The failure branch never touches the
                        ' buckets, so after an outage they keep their last successful values.
                        datapointObj.Val = 1
                        datapointObj.TextVal = "Up"
                        datapointObj.DateTimeUTC = StatTime

                    Else
                        Dim datapoint As New DataBucket
                        datapoint.Key = outputHistoryPort
                        datapoint.Description = "HTTP Port State"
                        datapoint.MonType = MonitorType.OPC
                        datapoint.Val = 1
                        datapoint.TextVal = "Up"
                        datapoint.DateTimeUTC = StatTime
                        datapoint.Legend = "HTTP Port State"
                        snmpconf.DataBuckets.Add(datapoint)


                    End If

                Catch ex As Exception
                End Try

                Try


                    Dim outputHistoryPort As String = "RESPONSECODE"
                    Dim datapointObj As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, outputHistoryPort)

                    If Not IsNothing(datapointObj) Then
                        ' RESPONSECODE holds newData.Value as both the number and its text form.
                        datapointObj.Val = newData.Value
                        datapointObj.TextVal = newData.Value.ToString
                        datapointObj.DateTimeUTC = StatTime

                    Else
                        Dim datapoint As New DataBucket
                        datapoint.Key = outputHistoryPort
                        datapoint.Description = "HTTP Response Code"
                        datapoint.MonType = MonitorType.OPC
                        datapoint.Val = newData.Value
                        datapoint.TextVal = newData.Value.ToString
                        datapoint.DateTimeUTC = StatTime
                        datapoint.Legend = "HTTP Response Code"
                        snmpconf.DataBuckets.Add(datapoint)


                    End If

                Catch ex As Exception
                End Try


                Try

                    Dim outputHistoryPort As String = "RESPONSETIME"
                    Dim datapointObj As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, outputHistoryPort)

                    If Not IsNothing(datapointObj) Then
                        ' RESPONSETIME keeps the raw response time as Val and its formatted form
                        ' as TextVal.
                        datapointObj.Val = newData.ResponseTime
                        datapointObj.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        datapointObj.DateTimeUTC = StatTime

                    Else
                        Dim datapoint As New DataBucket
                        datapoint.Key = outputHistoryPort
                        datapoint.Description = "HTTP Connection Responsetime"
                        datapoint.MonType = MonitorType.OPC
                        datapoint.Val = newData.ResponseTime
                        datapoint.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        datapoint.DateTimeUTC = StatTime
                        datapoint.Legend = "HTTP Connection Responsetime"
                        snmpconf.DataBuckets.Add(datapoint)


                    End If

                Catch ex As Exception
                End Try

                Dim Indexer As Integer = 0
                ' Find returns a negative index when no action is registered under "HTTPMONITOR_"
                ' plus MonitorID, and in that case the threshold check is skipped.
                Indexer = LogMessageEventCollection.Find("HTTPMONITOR_" & snmpconf.MonitorID)


                If Indexer >= 0 Then
                    Dim LogMessageAction As New mLogMessageEventAction

                    LogMessageAction = LogMessageEventCollection(Indexer)
                    snmpconf = checkMonitorThreshold(snmpconf, newData, DeviceConfiguration, StatTime, LogMessageAction)
                End If

                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                ' Agent methods also call UpdateSNMPMonitor after the database update, in the
                ' success, failure and Catch paths alike.
                UpdateSNMPMonitor(snmpconf)


            Else
                ' On failure the buckets and the threshold check are skipped; only status and a
                ' data row are written.
                snmpconf.Status = 0
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newData.Value, newData.StatusText, newData.DataLoss, newData.ResponseTime)
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                UpdateSNMPMonitor(snmpconf)

            End If


        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_Custom", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            UpdateSNMPMonitor(snmpconf)

        Finally
            newData = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Does the same as MonitorHTTPGET_URL_Agent for HTTPS results. The bucket keys are identical
    ''' and only the descriptions and legends differ, so anything reading buckets by key treats the
    ''' two alike.
    ''' </summary>
    Public Sub MonitorHTTPSGET_URL_Agent(ByVal snmpconf As SNMPMonitorConfiguration, StatTime As Long, newData As SNMP_Data)

        Try

            If newData.Status Then


                snmpconf.Status = 1
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newData.Value, newData.StatusText, newData.DataLoss, newData.ResponseTime)

                Try


                    Dim outputHistoryPort As String = "PORTSTATE"
                    Dim datapointObj As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, outputHistoryPort)

                    If Not IsNothing(datapointObj) Then
                        datapointObj.Val = 1
                        datapointObj.TextVal = "Up"
                        datapointObj.DateTimeUTC = StatTime

                    Else
                        Dim datapoint As New DataBucket
                        datapoint.Key = outputHistoryPort
                        datapoint.Description = "HTTPS Port State"
                        datapoint.MonType = MonitorType.OPC
                        datapoint.Val = 1
                        datapoint.TextVal = "Up"
                        datapoint.DateTimeUTC = StatTime
                        datapoint.Legend = "HTTPS Port State"
                        snmpconf.DataBuckets.Add(datapoint)


                    End If

                Catch ex As Exception
                End Try

                Try


                    Dim outputHistoryPort As String = "RESPONSECODE"
                    Dim datapointObj As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, outputHistoryPort)

                    If Not IsNothing(datapointObj) Then
                        datapointObj.Val = newData.Value
                        datapointObj.TextVal = newData.Value.ToString
                        datapointObj.DateTimeUTC = StatTime

                    Else
                        Dim datapoint As New DataBucket
                        datapoint.Key = outputHistoryPort
                        datapoint.Description = "HTTPS Response Code"
                        datapoint.MonType = MonitorType.OPC
                        datapoint.Val = newData.Value
                        datapoint.TextVal = newData.Value.ToString
                        datapoint.DateTimeUTC = StatTime
                        datapoint.Legend = "HTTPS Response Code"
                        snmpconf.DataBuckets.Add(datapoint)


                    End If

                Catch ex As Exception
                End Try


                Try

                    Dim outputHistoryPort As String = "RESPONSETIME"
                    Dim datapointObj As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, outputHistoryPort)

                    If Not IsNothing(datapointObj) Then
                        datapointObj.Val = newData.ResponseTime
                        datapointObj.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        datapointObj.DateTimeUTC = StatTime

                    Else
                        Dim datapoint As New DataBucket
                        datapoint.Key = outputHistoryPort
                        datapoint.Description = "HTTPS Connection Responsetime"
                        datapoint.MonType = MonitorType.OPC
                        datapoint.Val = newData.ResponseTime
                        datapoint.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                        datapoint.DateTimeUTC = StatTime
                        datapoint.Legend = "HTTPS Connection Responsetime"
                        snmpconf.DataBuckets.Add(datapoint)


                    End If

                Catch ex As Exception
                End Try

                Dim Indexer As Integer = 0
                ' The threshold action uses "HTTPSMONITOR_", the same key as MonitorHTTPSGET_URL,
                ' so an agent result and a direct probe for one MonitorID share one action.
                Indexer = LogMessageEventCollection.Find("HTTPSMONITOR_" & snmpconf.MonitorID)


                If Indexer >= 0 Then
                    Dim LogMessageAction As New mLogMessageEventAction

                    LogMessageAction = LogMessageEventCollection(Indexer)
                    snmpconf = checkMonitorThreshold(snmpconf, newData, DeviceConfiguration, StatTime, LogMessageAction)
                End If

                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                UpdateSNMPMonitor(snmpconf)


            Else
                snmpconf.Status = 0
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newData.Value, newData.StatusText, newData.DataLoss, newData.ResponseTime)
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                UpdateSNMPMonitor(snmpconf)

            End If


        Catch ex As Exception
            ' The error path persists through both ServerDBlog and UpdateSNMPMonitor, matching the
            ' other branches of this method.
            RaiseEvent WriteToErrorLog("Error in MonitorHTTPSGET_URL_Agent", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            UpdateSNMPMonitor(snmpconf)

        Finally
            newData = Nothing
        End Try

    End Sub

#End Region

#End Region

End Class
