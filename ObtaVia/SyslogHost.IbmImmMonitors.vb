' Polls hardware health readings for memory, disk, power supply, fan and temperature over SNMP and
' records each one against a monitored device. Every public method takes the same path. It reads
' the value either directly through snmpClient or, when DeviceConfiguration.NetworkAgentID is set,
' through NetworkAgent_IBM_IMM, then turns the health word into a numeric code and display text.
' It logs that sample with ServerDBlog.SNMP_AddMonitorData, refreshes a keyed DataBucket on the
' configuration, runs the string-based threshold check and persists the status. Each early exit
' logs a zero sample and persists a down status itself, because it skips the shared final persist.
Imports System.Net
Imports System.Net.Sockets
Imports System.ComponentModel
Imports Microsoft.VisualBasic.Logging
Imports PelbeVel.ErrorMessages
Imports NSNeoSec
Imports PelbeVel.FG_Enums
Imports Newtonsoft.Json

Partial Public Class SyslogHost


    ''' <summary>
    ''' Memory health monitor. It writes its outcome into snmpconf and persists it on every path, so
    ''' callers get no return value and rely on the stored status. Unlike the disk monitor it does
    ''' not look at snmpdata.Status; a result object with a non-null Value is treated as a good
    ''' reading.
    ''' </summary>
    Public Sub MonitorSNMPHWHIBM_IMM_Mem(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' Declared without an initial value, so it starts at 0 on each call. A health word that
        ' matches no case below therefore keeps code 0, the same code as "nonRecoverable".
        Dim ValueInt As Long
        Dim Value As String = ""
        Dim NetworkagentID As String = ""
        Try

            ' An empty or null agent ID selects a direct query from this host; any other value
            ' sends the query through that network agent.
            NetworkagentID = DeviceConfiguration.NetworkAgentID


            Dim snmpdata As PelbeVel.SNMP_Data
            ' The agent route is also nested inside this check, so a missing snmpClient stops both
            ' routes and ends in the "SNMP Agent Not available" branch at the bottom.
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(NetworkagentID) Then
                    snmpdata = snmpClient.getSNMPHWH_IBM_IMM_Mem(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_IBM_IMM.NetworkAgent_getSNMPHWHIBM_IMM_Mem(NetworkagentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)

                End If

                ' A null result means neither route produced a reading. This branch writes a zero
                ' sample, marks the monitor down and returns before the threshold check runs.
                If IsNothing(snmpdata) Then
                    'SNMP Agent unreachable
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    'no snmpdata so everything is down
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                Else
                    ' A result object without a value keeps the status text reported by the fetch
                    ' call, so the user sees that reason instead of a fixed message.
                    If Not IsNothing(snmpdata.Value) Then
                        Value = snmpdata.Value.ToString
                    Else
                        Value = ""
                        ' The trailing 100 and 0 fill the DataLoss and ResponseTime positions used
                        ' in the success call below, so a failed poll is stored as full loss with
                        ' no response time.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                        'no snmpdata so everything is down
                        snmpconf.Status = 0
                        snmpconf.StatusText = snmpdata.StatusText
                        snmpconf.LastTextValue = ""
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub
                    End If
                    ' Maps the raw SNMP word to a code and a display label. For example
                    ' "nonCritical" becomes code 4 with text "Non Critical", and "Normal" becomes
                    ' 255 with text "Normal". Any other word passes through unchanged as the text,
                    ' with code 0.
                    Select Case Value
                        Case "nonRecoverable"
                            ValueInt = 0
                            Value = "Non Recoverable"
                        Case "critical"
                            ValueInt = 2
                            Value = "Critical"
                        Case "nonCritical"
                            ValueInt = 4
                            Value = "Non Critical"
                        Case "Normal"
                            ValueInt = 255
                            Value = "Normal"
                    End Select
                    ' The last-value fields are set before the sample is logged and set again
                    ' after the bucket step, so they hold this reading whether or not the bucket
                    ' update succeeds.
                    snmpconf.LastValue = ValueInt
                    snmpconf.LastTextValue = Value
                    ' Unlike the failure calls, this one stores the measured DataLoss and
                    ' ResponseTime from the fetch together with the mapped code and label.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(ValueInt), Value, snmpdata.DataLoss, snmpdata.ResponseTime)

                    'add data to the datapackets as well
                    Try
                        Dim existingBucket As PelbeVel.DataBucket
                        ' DataBucketKeyExist returns the bucket already stored under "MEMHEALTH",
                        ' or Nothing, so each configuration carries one memory-health bucket
                        ' across polling cycles.
                        existingBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "MEMHEALTH")

                        ' Only Val, TextVal and DateTimeUTC are refreshed on an existing bucket.
                        ' Description and Legend keep the values set when it was created.
                        If Not IsNothing(existingBucket) Then
                            existingBucket.Val = CDbl(ValueInt)
                            existingBucket.TextVal = Value
                            existingBucket.DateTimeUTC = StatTime
                        Else
                            ' A bucket is only built the first time the key is missing. Later
                            ' cycles take the update branch above instead of appending duplicates.
                            Dim newBucket As New PelbeVel.DataBucket
                            newBucket.Key = "MEMHEALTH"
                            newBucket.Description = "Memory Health"
                            newBucket.MonType = PelbeVel.MonitorType.TYPE_MemoryHealth

                            newBucket.Val = CDbl(ValueInt)
                            newBucket.TextVal = Value
                            newBucket.DateTimeUTC = StatTime
                            newBucket.Legend = "Health State"
                            ' Any exception in this bucket step is swallowed by the empty Catch.
                            ' The sample has already been logged, and the monitor still goes on to
                            ' report OK.
                            snmpconf.DataBuckets.Add(newBucket)
                        End If
                    Catch ex As Exception
                    End Try

                    ' Status is set to OK before the threshold check, so the handler starts from
                    ' an OK baseline and can replace it with its own result.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = ValueInt
                    snmpconf.LastTextValue = Value

                End If
            Else
                'SNMP Agent unreachable
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                'no snmpdata so everything is down
                snmpconf.Status = 0
                ' Reached when snmpClient is Nothing. No query of any kind was attempted.
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim tmpIndex As Integer = 0
            ' The event action is looked up by a monitor-specific key. For MonitorID 42 the key is
            ' "HWHMEMMONITOR_42". Find returns a negative index when no action is configured, and
            ' the threshold step is then skipped.
            tmpIndex = LogMessageEventCollection.Find("HWHMEMMONITOR_" & CStr(snmpconf.MonitorID))
            If tmpIndex >= 0 Then
                Dim tmpaction As New PelbeVel.mLogMessageEventAction
                tmpaction = LogMessageEventCollection(tmpIndex)
                ' The handler receives the display text (for example "Non Critical", not
                ' "nonCritical"). Its returned configuration replaces snmpconf, so the persist
                ' below stores whatever status it decided on.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, Value, DeviceConfiguration, StatTime, tmpaction)
            Else
                'do nothing 
            End If

            ' The single persist for the success path. The early exits above each made their own
            ' call because they return before reaching it.
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Any unexpected error is reported through the WriteToErrorLog event, and the
            ' exception message becomes the status text. No sample is logged on this path, only
            ' the down status.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWHIBM_IMM_Mem ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try
    End Sub

    ''' <summary>
    ''' Disk health monitor. It follows the memory monitor but also checks the fetch's Status flag:
    ''' a result flagged false is treated as a failure even if it carries a value.
    ''' </summary>
    Public Sub MonitorSNMPHWH_IBM_IMM_Disk(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim ValueInt As Long
        Dim Value As String = ""
        Dim NetworkagentID As String = ""
        Try

            ' Chooses between a direct query and one routed through the configured network agent,
            ' as in the other monitors.
            NetworkagentID = DeviceConfiguration.NetworkAgentID


            Dim snmpdata As PelbeVel.SNMP_Data
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(NetworkagentID) Then
                    snmpdata = snmpClient.getSNMPHWH_IBM_IMM_Disk(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_IBM_IMM.NetworkAgent_getSNMPHWHIBM_IMM_Disk(NetworkagentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)

                End If

                ' A null result gets the same down handling as an unreachable agent, with "No SNMP
                ' Data available" as the text.
                If IsNothing(snmpdata) Then
                    'SNMP Agent unreachable
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    'no snmpdata so everything is down
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                Else
                    ' Only a result flagged true goes on to value mapping. A false flag falls to
                    ' the Else branch further down, which stores the fetch's own status text.
                    If snmpdata.Status = True Then
                        If Not IsNothing(snmpdata.Value) Then
                            Value = snmpdata.Value.ToString
                        Else
                            ' A successful fetch that still carries no value is logged as full
                            ' loss with a fixed message rather than the fetch's status text.
                            mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                            'no snmpdata so everything is down
                            snmpconf.Status = 0
                            snmpconf.StatusText = "No SNMP Data available"
                            snmpconf.LastTextValue = ""
                            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                            Exit Sub
                        End If
                        ' Same mapping as the other monitors: for example "critical" gives code 2
                        ' and text "Critical". Unmatched words keep code 0 and their raw text.
                        Select Case Value
                            Case "nonRecoverable"
                                ValueInt = 0
                                Value = "Non Recoverable"
                            Case "critical"
                                ValueInt = 2
                                Value = "Critical"
                            Case "nonCritical"
                                ValueInt = 4
                                Value = "Non Critical"
                            Case "Normal"
                                ValueInt = 255
                                Value = "Normal"
                        End Select
                        snmpconf.LastValue = ValueInt
                        snmpconf.LastTextValue = Value
                        ' Stores the mapped sample with the measured DataLoss and ResponseTime
                        ' before the bucket is touched.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(ValueInt), Value, snmpdata.DataLoss, snmpdata.ResponseTime)

                        'add data to the datapackets as well
                        Try
                            Dim existingBucket As PelbeVel.DataBucket
                            ' Finds the single "DISKHEALTH" bucket if an earlier cycle created it.
                            ' Only its value, text and timestamp are refreshed.
                            existingBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "DISKHEALTH")

                            If Not IsNothing(existingBucket) Then
                                existingBucket.Val = CDbl(ValueInt)
                                existingBucket.TextVal = Value
                                existingBucket.DateTimeUTC = StatTime
                            Else
                                ' First-time creation sets the description, monitor type and
                                ' legend, which later updates leave as they are.
                                Dim newBucket As New PelbeVel.DataBucket
                                newBucket.Key = "DISKHEALTH"
                                newBucket.Description = "Disk Health"
                                newBucket.MonType = PelbeVel.MonitorType.TYPE_DiskHealth
                                newBucket.Val = CDbl(ValueInt)
                                newBucket.TextVal = Value
                                newBucket.DateTimeUTC = StatTime
                                newBucket.Legend = "Health State"
                                snmpconf.DataBuckets.Add(newBucket)
                            End If
                        Catch ex As Exception
                        End Try

                        ' An OK baseline is set before the optional threshold check, which may
                        ' override it.
                        snmpconf.Status = 1
                        snmpconf.StatusText = "OK"
                        snmpconf.LastValue = ValueInt
                        snmpconf.LastTextValue = Value
                    Else
                        ' The fetch reported failure (Status False). Its StatusText is kept so the
                        ' cause is visible, and the method returns before the threshold check.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                        'no snmpdata so everything is down
                        snmpconf.Status = 0
                        snmpconf.StatusText = snmpdata.StatusText
                        snmpconf.LastTextValue = ""
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub
                    End If
                End If
            Else
                'SNMP Agent unreachable
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                'no snmpdata so everything is down
                snmpconf.Status = 0
                ' snmpClient is Nothing, so the monitor is marked down without any query.
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim tmpIndex As Integer = 0
            ' For MonitorID 7 the lookup key is "HWHDISKMONITOR_7". A negative index means no
            ' action exists and the threshold step is skipped.
            tmpIndex = LogMessageEventCollection.Find("HWHDISKMONITOR_" & CStr(snmpconf.MonitorID))
            If tmpIndex >= 0 Then
                Dim tmpaction As New PelbeVel.mLogMessageEventAction
                tmpaction = LogMessageEventCollection(tmpIndex)
                ' The handler is given the display label and DeviceConfiguration, and its returned
                ' configuration replaces snmpconf before the final persist.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, Value, DeviceConfiguration, StatTime, tmpaction)
            Else
                'do nothing 
            End If

            ' Persists the status for the success path, including any change made by the threshold
            ' handler.
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Errors are reported through WriteToErrorLog, and the monitor is stored as down with
            ' the exception message as the status text.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWHIBM_IMM_Disk ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try
    End Sub

    ''' <summary>
    ''' Power supply health monitor. Its flow is arranged differently from the others: mapping
    ''' happens inside the value check, and logging and bucket work follow after the If block. The
    ''' result is the same sequence of fetch, map, log, bucket, threshold check and persist.
    ''' </summary>
    Public Sub MonitorSNMPHWH_IBM_IMM_PSU(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim ValueInt As Long
        Dim Value As String = ""
        Dim NetworkagentID As String = ""
        Try

            ' An empty agent ID means direct polling; otherwise the network agent performs the
            ' query.
            NetworkagentID = DeviceConfiguration.NetworkAgentID


            Dim snmpdata As PelbeVel.SNMP_Data
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(NetworkagentID) Then
                    snmpdata = snmpClient.getSNMPHWH_IBM_IMM_PSU(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_IBM_IMM.NetworkAgent_getSNMPHWHIBM_IMM_PSU(NetworkagentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)

                End If

                ' Both the result object and its value must be present to reach mapping. Each
                ' missing piece has its own failure branch below.
                If Not IsNothing(snmpdata) Then
                    If Not IsNothing(snmpdata.Value) Then

                        Value = snmpdata.Value.ToString
                        ' Maps the raw word to a code and label. For example "nonRecoverable"
                        ' gives code 0 and text "Non Recoverable". Unmatched words keep code 0
                        ' with their raw text.
                        Select Case Value
                            Case "nonRecoverable"
                                ValueInt = 0
                                Value = "Non Recoverable"
                            Case "critical"
                                ValueInt = 2
                                Value = "Critical"
                            Case "nonCritical"
                                ValueInt = 4
                                Value = "Non Critical"
                            Case "Normal"
                                ValueInt = 255
                                Value = "Normal"
                        End Select
                    Else

                        ' The missing-value failure here differs from the other monitors. The
                        ' explanation goes into LastTextValue, StatusText is left empty, and
                        ' LastValue is reset to 0.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                        'no snmpdata so everything is down
                        snmpconf.LastValue = 0
                        snmpconf.LastTextValue = "No SNMP Value Received"
                        snmpconf.Status = 0
                        snmpconf.StatusText = ""

                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub
                    End If

                Else
                    ' A null result from either route is reported with the same "SNMP Agent Not
                    ' available" text used when snmpClient itself is missing.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    'no snmpdata so everything is down
                    snmpconf.Status = 0
                    snmpconf.StatusText = "SNMP Agent Not available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If


                ' Reached only after a value was mapped, because both failure branches above exit
                ' the method.
                snmpconf.LastValue = ValueInt
                snmpconf.LastTextValue = Value
                ' Logs the mapped code and label with the measured DataLoss and ResponseTime from
                ' the fetch.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(ValueInt), Value, snmpdata.DataLoss, snmpdata.ResponseTime)

                'add data to the datapackets as well
                Try
                    Dim existingBucket As PelbeVel.DataBucket
                    ' Reuses the configuration's "PSUHEALTH" bucket when present, so repeated
                    ' polls keep one bucket per key.
                    existingBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "PSUHEALTH")

                    If Not IsNothing(existingBucket) Then
                        existingBucket.Val = CDbl(ValueInt)
                        existingBucket.TextVal = Value
                        existingBucket.DateTimeUTC = StatTime
                    Else
                        ' The bucket is created once, with a description, monitor type and legend.
                        ' Later cycles only refresh its value, text and time.
                        Dim newBucket As New PelbeVel.DataBucket
                        newBucket.Key = "PSUHEALTH"
                        newBucket.Description = "Power Supply Health"
                        newBucket.MonType = PelbeVel.MonitorType.TYPE_PSUHealth
                        newBucket.Val = CDbl(ValueInt)
                        newBucket.TextVal = Value
                        newBucket.DateTimeUTC = StatTime
                        newBucket.Legend = "Health State"
                        ' An exception from this step is swallowed by the empty Catch below, and
                        ' the monitor still reports OK.
                        snmpconf.DataBuckets.Add(newBucket)
                    End If
                Catch ex As Exception
                End Try

                ' The OK baseline is set before the threshold check, which may replace it.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = ValueInt
                snmpconf.LastTextValue = Value

            Else
                'SNMP Agent unreachable
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                'no snmpdata so everything is down
                snmpconf.Status = 0
                ' snmpClient is Nothing, so the monitor is stored as down without any query.
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim tmpIndex As Integer = 0
            ' For MonitorID 12 the key is "HWHPSUMONITOR_12". The threshold check only runs when
            ' Find returns an index of 0 or more.
            tmpIndex = LogMessageEventCollection.Find("HWHPSUMONITOR_" & CStr(snmpconf.MonitorID))
            If tmpIndex >= 0 Then
                Dim tmpaction As New PelbeVel.mLogMessageEventAction
                tmpaction = LogMessageEventCollection(tmpIndex)
                ' The threshold handler works on the display text. Its returned configuration
                ' becomes snmpconf for the final persist.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, Value, DeviceConfiguration, StatTime, tmpaction)
            Else
                'do nothing 
            End If

            ' Final persist for the success path.
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Errors are reported through WriteToErrorLog, then stored as a down status carrying
            ' the exception message.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWHIBM_IMM_PSU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Fan health monitor. It differs from the others by treating an empty string value the same as
    ''' a missing one, and it prefixes the fetch's status text in that failure.
    ''' </summary>
    Public Sub MonitorSNMPHWH_IBM_IMM_FAN(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim ValueInt As Long
        Dim Value As String = ""
        Dim NetworkagentID As String = ""
        Try

            ' Selects a direct query or the network-agent route, based on whether an agent ID is
            ' configured.
            NetworkagentID = DeviceConfiguration.NetworkAgentID


            Dim snmpdata As PelbeVel.SNMP_Data
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(NetworkagentID) Then
                    snmpdata = snmpClient.getSNMPHWH_IBM_IMM_Fan(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_IBM_IMM.NetworkAgent_getSNMPHWHIBM_IMM_FAN(NetworkagentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)

                End If

                ' A null result means no reading came back from either route. The monitor is
                ' stored as down and the method returns.
                If IsNothing(snmpdata) Then
                    'SNMP Agent unreachable
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    'no snmpdata so everything is down
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                Else

                    ' String.IsNullOrEmpty rejects both a null and an empty value, so an empty
                    ' reply fails here instead of being mapped to code 0.
                    If Not String.IsNullOrEmpty(snmpdata.Value) Then
                        Value = snmpdata.Value.ToString
                        ' Same mapping as the other monitors: for example "Normal" gives 255 and
                        ' "Normal". Unmatched words keep code 0 and their raw text.
                        Select Case Value
                            Case "nonRecoverable"
                                ValueInt = 0
                                Value = "Non Recoverable"
                            Case "critical"
                                ValueInt = 2
                                Value = "Critical"
                            Case "nonCritical"
                                ValueInt = 4
                                Value = "Non Critical"
                            Case "Normal"
                                ValueInt = 255
                                Value = "Normal"
                        End Select
                        snmpconf.LastValue = ValueInt
                        snmpconf.LastTextValue = Value
                        ' Stores the sample with the measured DataLoss and ResponseTime before the
                        ' bucket update.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(ValueInt), Value, snmpdata.DataLoss, snmpdata.ResponseTime)

                        'add data to the datapackets as well
                        Try
                            Dim existingBucket As PelbeVel.DataBucket
                            ' Looks up the existing "FANHEALTH" bucket, so one bucket per key is
                            ' maintained across cycles.
                            existingBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FANHEALTH")

                            If Not IsNothing(existingBucket) Then
                                existingBucket.Val = CDbl(ValueInt)
                                existingBucket.TextVal = Value
                                existingBucket.DateTimeUTC = StatTime
                            Else
                                ' Created only on the first successful reading. Its description,
                                ' type and legend are fixed from then on.
                                Dim newBucket As New PelbeVel.DataBucket
                                newBucket.Key = "FANHEALTH"
                                newBucket.Description = "Fan Health"
                                newBucket.MonType = PelbeVel.MonitorType.TYPE_FANHealth
                                newBucket.Val = CDbl(ValueInt)
                                newBucket.TextVal = Value
                                newBucket.DateTimeUTC = StatTime
                                newBucket.Legend = "Health State"
                                snmpconf.DataBuckets.Add(newBucket)
                            End If
                        Catch ex As Exception
                        End Try

                        ' OK is set before the threshold check so that the handler can override
                        ' it.
                        snmpconf.Status = 1
                        snmpconf.StatusText = "OK"
                        snmpconf.LastValue = ValueInt
                        snmpconf.LastTextValue = Value
                    Else
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                        'no snmpdata so everything is down
                        snmpconf.Status = 0
                        ' The fixed prefix is joined with the fetch's status text. For example a
                        ' status text of "timeout" gives "SNMP Agent No Value received timeout".
                        snmpconf.StatusText = "SNMP Agent No Value received " & snmpdata.StatusText
                        snmpconf.LastTextValue = ""
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub
                    End If
                End If
            Else
                'SNMP Agent unreachable
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                'no snmpdata so everything is down
                snmpconf.Status = 0
                ' snmpClient is Nothing, so no query is attempted and the monitor is stored as
                ' down.
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim tmpIndex As Integer = 0
            ' For MonitorID 3 the key is "HWHFANMONITOR_3". A missing action leaves the OK status
            ' unchanged.
            tmpIndex = LogMessageEventCollection.Find("HWHFANMONITOR_" & CStr(snmpconf.MonitorID))
            If tmpIndex >= 0 Then
                Dim tmpaction As New PelbeVel.mLogMessageEventAction
                tmpaction = LogMessageEventCollection(tmpIndex)
                ' The handler's returned configuration replaces snmpconf, so the final persist
                ' reflects any threshold outcome.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, Value, DeviceConfiguration, StatTime, tmpaction)
            Else
                'do nothing 
            End If

            ' Persists the success-path status after the optional threshold check.
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Errors are reported through WriteToErrorLog and stored as a down status with the
            ' exception message.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_IBM_IMM_FAN ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    ''' <summary>
    ''' Temperature health monitor. It is the only monitor that recognises "Unknown", and the only
    ''' one that treats a null value as a reading rather than a failure.
    ''' </summary>
    Public Sub MonitorSNMPHWH_IBM_IMM_Temp(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim ValueInt As Long
        Dim Value As String = ""
        Dim NetworkagentID As String = ""
        Try

            ' An empty agent ID means direct polling; otherwise the query goes through the network
            ' agent.
            NetworkagentID = DeviceConfiguration.NetworkAgentID


            Dim snmpdata As PelbeVel.SNMP_Data
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(NetworkagentID) Then
                    snmpdata = snmpClient.getSNMPHWH_IBM_IMM_Temp(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpdata = NetworkAgent_IBM_IMM.NetworkAgent_getSNMPHWHIBM_IMM_Temp(NetworkagentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)

                End If

                ' A null result is the only fetch outcome here that ends in a down status before
                ' mapping.
                If IsNothing(snmpdata) Then
                    'SNMP Agent unreachable
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    'no snmpdata so everything is down
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                Else
                    If Not IsNothing(snmpdata.Value) Then
                        Value = snmpdata.Value.ToString
                    Else
                        ' A null value becomes an empty string and continues. It matches no case,
                        ' so it is logged and bucketed with code 0 and empty text, and the monitor
                        ' is still marked OK.
                        Value = ""
                    End If
                    Select Case Value
                        Case "nonRecoverable"
                            ValueInt = 0
                            Value = "Non Recoverable"
                        Case "critical"
                            ValueInt = 2
                            Value = "Critical"
                        Case "nonCritical"
                            ValueInt = 4
                            Value = "Non Critical"
                        Case "Normal"
                            ValueInt = 255
                            Value = "Normal"
                        ' The extra "Unknown" case maps to code 5 with text "Unknown". The other
                        ' monitors would pass this word through with code 0.
                        Case "Unknown"
                            ValueInt = 5
                            Value = "Unknown"
                    End Select
                    snmpconf.LastValue = ValueInt
                    snmpconf.LastTextValue = Value
                    ' Logs the mapped code and label with the measured DataLoss and ResponseTime,
                    ' including when the value was null.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, CDbl(ValueInt), Value, snmpdata.DataLoss, snmpdata.ResponseTime)

                    'add data to the datapackets as well
                    Try
                        Dim existingBucket As PelbeVel.DataBucket
                        ' Reuses the existing "TEMPHEALTH" bucket when present, so each
                        ' configuration keeps a single temperature bucket.
                        existingBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TEMPHEALTH")

                        If Not IsNothing(existingBucket) Then
                            existingBucket.Val = CDbl(ValueInt)
                            existingBucket.TextVal = Value
                            existingBucket.DateTimeUTC = StatTime
                        Else
                            ' First-time bucket creation. Later polls only refresh its value, text
                            ' and timestamp.
                            Dim newBucket As New PelbeVel.DataBucket
                            newBucket.Key = "TEMPHEALTH"
                            newBucket.Description = "Temperature Health"
                            newBucket.MonType = PelbeVel.MonitorType.TYPE_TemperatureHealth
                            newBucket.Val = CDbl(ValueInt)
                            newBucket.TextVal = Value
                            newBucket.DateTimeUTC = StatTime
                            newBucket.Legend = "Health State"
                            snmpconf.DataBuckets.Add(newBucket)
                        End If
                    Catch ex As Exception
                    End Try

                    ' OK is set here even for the empty-value case above. The threshold check may
                    ' still override it.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = ValueInt
                    snmpconf.LastTextValue = Value

                End If
            Else
                'SNMP Agent unreachable
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                'no snmpdata so everything is down
                snmpconf.Status = 0
                ' snmpClient is Nothing, so the monitor is stored as down without a query.
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim tmpIndex As Integer = 0
            ' For MonitorID 9 the key is "HWHTEMPMONITOR_9". Without a matching action, the
            ' threshold step is skipped.
            tmpIndex = LogMessageEventCollection.Find("HWHTEMPMONITOR_" & CStr(snmpconf.MonitorID))
            If tmpIndex >= 0 Then
                Dim tmpaction As New PelbeVel.mLogMessageEventAction
                tmpaction = LogMessageEventCollection(tmpIndex)
                ' The handler receives the display text, which can be empty when no value arrived.
                ' Its returned configuration replaces snmpconf.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, Value, DeviceConfiguration, StatTime, tmpaction)
            Else
                'do nothing 
            End If

            ' Persists the final status for the success path.
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            ' Errors are reported through WriteToErrorLog and stored as a down status with the
            ' exception message as the status text.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_IBM_IMM_Temp ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

End Class
