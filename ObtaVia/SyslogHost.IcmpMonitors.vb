' Updates ICMP monitor entries of SyslogHost from reachability results, either by pinging the
' value in the monitor's OID field or by applying a result reported by an agent. On a result, the
' code sets Status, StatusText and LastTextValue on the SNMPMonitorConfiguration, records a
' history row through ServerDBlog.SNMP_AddMonitorData, and upserts two buckets keyed "PORTSTATE"
' and "RESPONSETIME" in snmpconf.DataBuckets. It then looks up an event action under
' "ICMPMONITOR_" plus the monitor ID and lets mdThresholdHandler.checkStringBasedMonitorThreshold
' return a possibly changed configuration. Only after that is status persisted with
' SNMP_UpdateMonitorStatus. Exceptions in the outer Try are logged through WriteToErrorLog and
' stored as Status 0 with the message as text.
Imports PelbeVel.modGlobals
Imports PelbeVel.mdDefaults
Imports PelbeVel.modEnumeration
Imports System.ServiceProcess
Imports PelbeVel
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data.SqlClient
Imports Newtonsoft
Partial Public Class SyslogHost

    ''' <summary>
    ''' Monitors the ICMP state of any device.
    ''' </summary>
    Public Sub MonitorICMPConnect(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' Pings snmpconf.OID through networkMonitors.PingDevice and maps the PingReplyStatus onto
        ' the configuration: Status True gives Status 1 and "OK", anything else gives Status 0 and
        ' "Down". StatTime is used unchanged for the history row and both buckets, so all three
        ' carry the same sample time.
        Dim ReturnMessage As New PingReplyStatus


        Try
            ' The OID field serves as the ping target here; 10000 is passed as PingDevice's second
            ' argument.
            ReturnMessage = networkMonitors.PingDevice(snmpconf.OID, 10000)

            If ReturnMessage.Status = True Then
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.ResponseTime = ReturnMessage.RTT
                ' CInt rounds RTT to an Integer for formatting and raises OverflowException
                ' outside Integer range, which the outer Catch turns into a failed status.
                snmpconf.LastTextValue = snmpconf.OID & " Up - Response Time : " & getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                ' Example: an RTT of 15 writes (Device, StatTime, MonitorID, 1, "Up", 0, 15). The
                ' sixth argument sits where the agent path passes newData.DataLoss; the Down
                ' branch passes 100 there.
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, "Up", 0, ReturnMessage.RTT)


                ' DataBucketKeyExist returns the existing bucket for the key or Nothing, so
                ' repeated runs update one PORTSTATE bucket in place instead of adding more. An
                ' exception in this block is discarded, so the response-time bucket and the status
                ' write below still run.
                Try

                    Dim DataBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")


                    If Not IsNothing(DataBucket) Then
                        DataBucket.Val = 1
                        DataBucket.TextVal = "Up"
                        DataBucket.DateTimeUTC = StatTime
                    Else
                        Dim _UpDataBucket As New DataBucket
                        _UpDataBucket.Key = "PORTSTATE"
                        _UpDataBucket.Description = "ICMPState"
                        _UpDataBucket.MonType = MonitorType.SNMPInt
                        _UpDataBucket.Val = 1
                        _UpDataBucket.TextVal = "Up"
                        _UpDataBucket.DateTimeUTC = StatTime
                        _UpDataBucket.Legend = "ICMP State"


                        ' Reached only while the key is missing; the bucket joins the list owned
                        ' by snmpconf, so later calls on the same configuration find and update
                        ' it.
                        snmpconf.DataBuckets.Add(_UpDataBucket)

                    End If

                Catch ex As Exception


                End Try

                ' Same upsert pattern for RESPONSETIME: Val holds the raw RTT and TextVal its
                ' formatted form.
                Try
                    Dim ResponseTimeDb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(ResponseTimeDb) Then
                        ResponseTimeDb.Val = ReturnMessage.RTT
                        ResponseTimeDb.TextVal = getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                        ResponseTimeDb.DateTimeUTC = StatTime
                    Else
                        Dim newBucket As New DataBucket

                        newBucket.Key = "RESPONSETIME"
                        newBucket.Description = "ICMP Responsetime"
                        newBucket.MonType = MonitorType.SNMPInt
                        newBucket.Val = ReturnMessage.RTT
                        newBucket.TextVal = getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                        newBucket.DateTimeUTC = StatTime
                        newBucket.Legend = "ICMP Responsetime"
                        snmpconf.DataBuckets.Add(newBucket)

                    End If

                Catch ex As Exception

                End Try

                Dim _LogMessageEventAction_index As Integer = 0
                ' Find returns an index into LogMessageEventCollection, and a negative value means
                ' no action is registered for this monitor. Example: MonitorID 42 gives the key
                ' "ICMPMONITOR_42".
                _LogMessageEventAction_index = LogMessageEventCollection.Find("ICMPMONITOR_" & snmpconf.MonitorID)

                If _LogMessageEventAction_index >= 0 Then

                    Dim _LogMessageEventAction As New mLogMessageEventAction
                    _LogMessageEventAction = LogMessageEventCollection(_LogMessageEventAction_index)

                    ' The handler receives the literal "Up" and its return value replaces
                    ' snmpconf; this has to precede SNMP_UpdateMonitorStatus so whatever it
                    ' changes is saved.
                    snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, "Up", DeviceConfiguration, StatTime, _LogMessageEventAction)
                End If
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            Else
                ' snmpconf.ResponseTime is not assigned in this branch, so it keeps the value from
                ' the last successful ping.
                snmpconf.Status = 0
                snmpconf.StatusText = "Down"
                snmpconf.LastTextValue = snmpconf.OID & " Down - Response Time : " & getPrettyTimeFromMilliSeconds(ReturnMessage.RTT)
                ' Same history call as the Up branch, but with value 0, text "Down" and 100 in the
                ' sixth position.
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "Down", 100, ReturnMessage.RTT)
                Try

                    ' Same upsert as in the Up branch with Val 0 and TextVal "Down"; an existing
                    ' bucket keeps its original Description and Legend, since only Val, TextVal
                    ' and DateTimeUTC are rewritten.
                    Dim DataBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                    If Not IsNothing(DataBucket) Then
                        DataBucket.Val = 0
                        DataBucket.TextVal = "Down"
                        DataBucket.DateTimeUTC = StatTime
                    Else
                        Dim DownDataBucket As New DataBucket
                        DownDataBucket.Key = "PORTSTATE"
                        DownDataBucket.Description = "ICMO State"
                        DownDataBucket.MonType = MonitorType.SNMPInt
                        DownDataBucket.Val = 0
                        DownDataBucket.TextVal = "Down"
                        DownDataBucket.DateTimeUTC = StatTime
                        DownDataBucket.Legend = "ICMP State"
                        snmpconf.DataBuckets.Add(DownDataBucket)

                    End If

                Catch ex As Exception


                End Try
                ' RESPONSETIME is still refreshed with whatever RTT the failed reply carries.
                Try
                    Dim ResponseTimeDb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(ResponseTimeDb) Then
                        ResponseTimeDb.Val = ReturnMessage.RTT
                        ResponseTimeDb.TextVal = getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                        ResponseTimeDb.DateTimeUTC = StatTime
                    Else
                        Dim DownTime As New DataBucket

                        DownTime.Key = "RESPONSETIME"
                        DownTime.Description = "ICMP Responsetime"
                        DownTime.MonType = MonitorType.SNMPInt
                        DownTime.Val = ReturnMessage.RTT
                        DownTime.TextVal = getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                        DownTime.DateTimeUTC = StatTime
                        DownTime.Legend = "ICMP Responsetime"
                        snmpconf.DataBuckets.Add(DownTime)
                    End If

                Catch ex As Exception

                End Try

                Dim _LogMessageEventAction_index As Integer = 0
                ' Same key lookup as the Up branch, but the threshold handler receives "Down".
                _LogMessageEventAction_index = LogMessageEventCollection.Find("ICMPMONITOR_" & snmpconf.MonitorID)
                If _LogMessageEventAction_index >= 0 Then
                    Dim _LogMessageEventAction As New mLogMessageEventAction
                    _LogMessageEventAction = LogMessageEventCollection(_LogMessageEventAction_index)
                    snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, "Down", DeviceConfiguration, StatTime, _LogMessageEventAction)
                End If

                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

            End If

        Catch ex As Exception
            ' Exceptions from PingDevice, formatting, SNMP_AddMonitorData or the threshold handler
            ' land here; Status 0 and the exception message are saved, while the buckets keep
            ' whatever state they had reached.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_ICMPConnection", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Finally
            ReturnMessage = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Applies an agent-reported result in newData without pinging. newData.MonitorStatus decides
    ''' whether there is a result at all; newData.Status then chooses Status 1 or 0, while
    ''' StatusText comes straight from the agent. Unlike MonitorICMPConnect, each result branch also
    ''' calls UpdateSNMPMonitor after persisting status.
    ''' </summary>
    Public Sub MonitorICMPConnect_Agent(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long, ByVal newData As SNMP_Data)
        ' Holds the event action found by key for the threshold check; cleared in Finally.
        Dim _Legacy_LogMessageEventAction As New mLogMessageEventAction

        Try
            If newData.MonitorStatus = True Then
                If newData.Status = True Then
                    snmpconf.Status = 1
                    snmpconf.StatusText = newData.StatusText
                    snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                    ' The history row follows the text of newData.Value, not newData.Status: "Up"
                    ' writes 1, "Down" writes 0, and any other text writes no row. Example: Status
                    ' True with Value "Down" writes a 0 row while the monitor Status becomes 1. If
                    ' Value is Nothing, ToString raises NullReferenceException and the outer Catch
                    ' handles it.
                    Select Case newData.Value.ToString
                        Case "Up"
                            ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)
                        Case "Down"
                            ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)

                    End Select


                    Try

                        ' PORTSTATE here follows newData.Status, so it is set to Up even when
                        ' newData.Value is "Down".
                        Dim DataBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")


                        If Not IsNothing(DataBucket) Then
                            DataBucket.Val = 1
                            DataBucket.TextVal = "Up"
                            DataBucket.DateTimeUTC = StatTime
                        Else
                            Dim _UpDataBucket As New DataBucket
                            _UpDataBucket.Key = "PORTSTATE"
                            _UpDataBucket.Description = "ICMPState"
                            _UpDataBucket.MonType = MonitorType.SNMPInt
                            _UpDataBucket.Val = 1
                            _UpDataBucket.TextVal = "Up"
                            _UpDataBucket.DateTimeUTC = StatTime
                            _UpDataBucket.Legend = "ICMP State"


                            snmpconf.DataBuckets.Add(_UpDataBucket)

                        End If

                    Catch ex As Exception


                    End Try

                    Try
                        ' The agent's ResponseTime is used directly, without CInt, for both Val
                        ' and the formatted text.
                        Dim ResponseTimeDb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                        If Not IsNothing(ResponseTimeDb) Then
                            ResponseTimeDb.Val = newData.ResponseTime
                            ResponseTimeDb.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                            ResponseTimeDb.DateTimeUTC = StatTime
                        Else
                            Dim newBucket As New DataBucket

                            newBucket.Key = "RESPONSETIME"
                            newBucket.Description = "ICMP Responsetime"
                            newBucket.MonType = MonitorType.SNMPInt
                            newBucket.Val = newData.ResponseTime
                            newBucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                            newBucket.DateTimeUTC = StatTime
                            newBucket.Legend = "ICMP Responsetime"
                            snmpconf.DataBuckets.Add(newBucket)

                        End If

                    Catch ex As Exception

                    End Try

                    ' FindLogMessage returns the action itself or Nothing, so no index check is
                    ' needed; the threshold handler gets the agent's Value text rather than a
                    ' fixed "Up".
                    _Legacy_LogMessageEventAction = LogMessageEventCollection.FindLogMessage("ICMPMONITOR_" & snmpconf.MonitorID)
                    If Not IsNothing(_Legacy_LogMessageEventAction) Then
                        snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString, DeviceConfiguration, StatTime, _Legacy_LogMessageEventAction)
                    End If


                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    ' Runs after the database status write and receives the configuration returned
                    ' by the threshold handler.
                    UpdateSNMPMonitor(snmpconf)
                Else

                    ' Agent reported a result with Status False: the same steps run with Status 0
                    ' and PORTSTATE "Down", and the history row still follows newData.Value.
                    snmpconf.Status = 0
                    snmpconf.StatusText = newData.StatusText
                    snmpconf.LastTextValue = newData.StatusText & " - Response Time : " & getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                    Select Case newData.Value.ToString
                        Case "Up"
                            ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)
                        Case "Down"
                            ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, newData.Value.ToString, newData.DataLoss, newData.ResponseTime)

                    End Select


                    Try

                        ' On creation this bucket gets the same Description and Legend as in the
                        ' Status True branch; only Val and TextVal differ.
                        Dim DataBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")


                        If Not IsNothing(DataBucket) Then
                            DataBucket.Val = 0
                            DataBucket.TextVal = "Down"
                            DataBucket.DateTimeUTC = StatTime
                        Else
                            Dim _UpDataBucket As New DataBucket
                            _UpDataBucket.Key = "PORTSTATE"
                            _UpDataBucket.Description = "ICMPState"
                            _UpDataBucket.MonType = MonitorType.SNMPInt
                            _UpDataBucket.Val = 0
                            _UpDataBucket.TextVal = "Down"
                            _UpDataBucket.DateTimeUTC = StatTime
                            _UpDataBucket.Legend = "ICMP State"


                            snmpconf.DataBuckets.Add(_UpDataBucket)

                        End If

                    Catch ex As Exception


                    End Try

                    Try
                        Dim ResponseTimeDb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                        If Not IsNothing(ResponseTimeDb) Then
                            ResponseTimeDb.Val = newData.ResponseTime
                            ResponseTimeDb.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                            ResponseTimeDb.DateTimeUTC = StatTime
                        Else
                            Dim newBucket As New DataBucket

                            newBucket.Key = "RESPONSETIME"
                            newBucket.Description = "ICMP Responsetime"
                            newBucket.MonType = MonitorType.SNMPInt
                            newBucket.Val = newData.ResponseTime
                            newBucket.TextVal = getPrettyTimeFromMilliSeconds(newData.ResponseTime)
                            newBucket.DateTimeUTC = StatTime
                            newBucket.Legend = "ICMP Responsetime"
                            snmpconf.DataBuckets.Add(newBucket)

                        End If

                    Catch ex As Exception

                    End Try


                    ' Same lookup and threshold call as the Status True branch, again passing the
                    ' agent's Value text.
                    _Legacy_LogMessageEventAction = LogMessageEventCollection.FindLogMessage("ICMPMONITOR_" & snmpconf.MonitorID)
                    If Not IsNothing(_Legacy_LogMessageEventAction) Then
                        snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, newData.Value.ToString, DeviceConfiguration, StatTime, _Legacy_LogMessageEventAction)
                    End If


                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    UpdateSNMPMonitor(snmpconf)
                End If
            Else
                ' MonitorStatus False means no usable result: the agent's text is logged as an
                ' error and saved as status, with no history row, no bucket change, no threshold
                ' check and no UpdateSNMPMonitor call.
                RaiseEvent WriteToErrorLog("Error in MonitorICMPConnect_Agent", newData.StatusText)

                snmpconf.Status = 0
                snmpconf.StatusText = newData.StatusText
                snmpconf.LastTextValue = newData.StatusText
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If

        Catch ex As Exception
            ' Any exception in the branches above, including a Nothing Value, ends here with
            ' Status 0 and the message saved; UpdateSNMPMonitor is not called on this path.
            RaiseEvent WriteToErrorLog("Error in MonitorICMPConnect_Agent", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Finally
            ' Both assignments only clear local references; newData is passed ByVal, so the
            ' caller's reference is unaffected.
            newData = Nothing
            _Legacy_LogMessageEventAction = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Repeats the steps of MonitorICMPConnect, pinging snmpconf.OID itself; the difference is that
    ''' 10 rather than 10000 is passed as PingDevice's second argument. No agent data is used and
    ''' UpdateSNMPMonitor is not called.
    ''' </summary>
    Public Sub MonitorICMPConnect_Agent_old(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim ReturnMessage As New PingReplyStatus


        Try
            ' The second argument is 10 here, against 10000 in MonitorICMPConnect.
            ReturnMessage = networkMonitors.PingDevice(snmpconf.OID, 10)

            If ReturnMessage.Status = True Then
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.ResponseTime = ReturnMessage.RTT
                snmpconf.LastTextValue = snmpconf.OID & " Up - Response Time : " & getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                ' Up history row: value 1, text "Up", 0 in the sixth position and the raw RTT.
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 1, "Up", 0, ReturnMessage.RTT)


                Try

                    ' Upsert of PORTSTATE by key; exceptions here are discarded so the remaining
                    ' steps still run.
                    Dim DataBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")


                    If Not IsNothing(DataBucket) Then
                        DataBucket.Val = 1
                        DataBucket.TextVal = "Up"
                        DataBucket.DateTimeUTC = StatTime
                    Else
                        Dim _UpDataBucket As New DataBucket
                        _UpDataBucket.Key = "PORTSTATE"
                        _UpDataBucket.Description = "ICMPState"
                        _UpDataBucket.MonType = MonitorType.SNMPInt
                        _UpDataBucket.Val = 1
                        _UpDataBucket.TextVal = "Up"
                        _UpDataBucket.DateTimeUTC = StatTime
                        _UpDataBucket.Legend = "ICMP State"


                        snmpconf.DataBuckets.Add(_UpDataBucket)

                    End If

                Catch ex As Exception


                End Try

                Try
                    ' RESPONSETIME bucket updated or created with the raw RTT and its formatted
                    ' text.
                    Dim ResponseTimeDb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(ResponseTimeDb) Then
                        ResponseTimeDb.Val = ReturnMessage.RTT
                        ResponseTimeDb.TextVal = getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                        ResponseTimeDb.DateTimeUTC = StatTime
                    Else
                        Dim newBucket As New DataBucket

                        newBucket.Key = "RESPONSETIME"
                        newBucket.Description = "ICMP Responsetime"
                        newBucket.MonType = MonitorType.SNMPInt
                        newBucket.Val = ReturnMessage.RTT
                        newBucket.TextVal = getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                        newBucket.DateTimeUTC = StatTime
                        newBucket.Legend = "ICMP Responsetime"
                        snmpconf.DataBuckets.Add(newBucket)

                    End If

                Catch ex As Exception

                End Try

                Dim _LogMessageEventAction_index As Integer = 0
                ' A negative index means no event action exists for "ICMPMONITOR_" plus this
                ' MonitorID, and the threshold check is skipped.
                _LogMessageEventAction_index = LogMessageEventCollection.Find("ICMPMONITOR_" & snmpconf.MonitorID)

                If _LogMessageEventAction_index >= 0 Then

                    Dim _LogMessageEventAction As New mLogMessageEventAction
                    _LogMessageEventAction = LogMessageEventCollection(_LogMessageEventAction_index)

                    ' The returned configuration replaces snmpconf before it is persisted below.
                    snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, "Up", DeviceConfiguration, StatTime, _LogMessageEventAction)
                End If
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            Else
                ' As in MonitorICMPConnect, ResponseTime is left untouched when the ping fails.
                snmpconf.Status = 0
                snmpconf.StatusText = "Down"
                snmpconf.LastTextValue = snmpconf.OID & " Down - Response Time : " & getPrettyTimeFromMilliSeconds(ReturnMessage.RTT)
                ' Down history row: value 0, text "Down" and 100 in the sixth position.
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "Down", 100, ReturnMessage.RTT)
                Try

                    Dim DataBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PORTSTATE")
                    If Not IsNothing(DataBucket) Then
                        DataBucket.Val = 0
                        DataBucket.TextVal = "Down"
                        DataBucket.DateTimeUTC = StatTime
                    Else
                        Dim DownDataBucket As New DataBucket
                        DownDataBucket.Key = "PORTSTATE"
                        DownDataBucket.Description = "ICMO State"
                        DownDataBucket.MonType = MonitorType.SNMPInt
                        DownDataBucket.Val = 0
                        DownDataBucket.TextVal = "Down"
                        DownDataBucket.DateTimeUTC = StatTime
                        DownDataBucket.Legend = "ICMP State"
                        snmpconf.DataBuckets.Add(DownDataBucket)

                    End If

                Catch ex As Exception


                End Try
                Try
                    ' RESPONSETIME is refreshed even on failure, using the RTT from the failed
                    ' reply.
                    Dim ResponseTimeDb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "RESPONSETIME")
                    If Not IsNothing(ResponseTimeDb) Then
                        ResponseTimeDb.Val = ReturnMessage.RTT
                        ResponseTimeDb.TextVal = getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                        ResponseTimeDb.DateTimeUTC = StatTime
                    Else
                        Dim DownTime As New DataBucket

                        DownTime.Key = "RESPONSETIME"
                        DownTime.Description = "ICMP Responsetime"
                        DownTime.MonType = MonitorType.SNMPInt
                        DownTime.Val = ReturnMessage.RTT
                        DownTime.TextVal = getPrettyTimeFromMilliSeconds(CInt(ReturnMessage.RTT))
                        DownTime.DateTimeUTC = StatTime
                        DownTime.Legend = "ICMP Responsetime"
                        snmpconf.DataBuckets.Add(DownTime)
                    End If

                Catch ex As Exception

                End Try

                Dim _LogMessageEventAction_index As Integer = 0
                _LogMessageEventAction_index = LogMessageEventCollection.Find("ICMPMONITOR_" & snmpconf.MonitorID)
                If _LogMessageEventAction_index >= 0 Then
                    Dim _LogMessageEventAction As New mLogMessageEventAction
                    _LogMessageEventAction = LogMessageEventCollection(_LogMessageEventAction_index)
                    ' Threshold check with "Down", run only when an event action was found.
                    snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, "Down", DeviceConfiguration, StatTime, _LogMessageEventAction)
                End If

                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

            End If

        Catch ex As Exception
            ' Uses the same log title as MonitorICMPConnect, so errors from the two methods appear
            ' identically in the error log.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_ICMPConnection", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ex.Message
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Finally
            ReturnMessage = Nothing
        End Try

    End Sub

End Class
