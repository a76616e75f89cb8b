' Checks monitor samples against each monitor's configured threshold and turns threshold crossings
' into alert and event records placed on the ServerDBlog database queue, with optional
' notifications. A check function compares the sample and asks EventAction.CheckEvent whether an
' alert is due. It records the outcome on the configuration through ThresholdExceeded, Status and
' StatusText, then calls a sender that builds a DbQueueData record. The raise senders create or
' update an alert and register an alert-to-event mapping; the clear senders remove that mapping
' and reset the EventAction's alert id and counter, so the next raise starts a fresh alert.
' ThresholdExceeded ties the halves together: a clear is only sent while it is True and sets it
' back to False, so each raise is followed by at most one clear. The process functions queue
' standalone events that carry no alert.
Imports System.Data.SqlClient
Imports PelbeVel
Imports System.IO
Imports System.Data.Odbc

''' <summary>
''' The module keeps no fields of its own. Every piece of monitor state is read from and written to
''' the arguments: the SNMPMonitorConfiguration, the mLogMessageEventAction and the
''' LogMessageEventReturn values that pass between the check functions and the senders.
''' </summary>
Module mdThresholdHandler

#Region "Check Thresholds"

    ''' <summary>
    ''' Stores one SNMP sample as statistics and then evaluates it against the monitor's threshold.
    ''' The first branch handles the numeric SNMP types, the second handles OctetString, and the
    ''' last handles every other type. Callers should use the returned configuration, because it
    ''' carries the updated ThresholdExceeded, Status and StatusText that decide whether the next
    ''' sample raises or clears.
    ''' </summary>
    Public Function checkSNMPMonitorThreshold(ByVal snmpconf As SNMPMonitorConfiguration, ByVal newdata As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings, ByVal StatTime As Long, ByVal EventAction As mLogMessageEventAction) As SNMPMonitorConfiguration
        Try

            ' The type name is matched as an exact, case-sensitive string against seven numeric
            ' names. A value such as "counter32" does not match here and falls through to the
            ' final Else branch.
            If newdata.DataType = "Counter32" Or newdata.DataType = "Counter64" Or newdata.DataType = "TimeTicks" Or newdata.DataType = "Gauge" Or newdata.DataType = "Gauge32" Or newdata.DataType = "Integer" Or newdata.DataType = "Int32" Then
                mdDefaults.ServerDBlog.SendErrorMessage("checkSNMPMonitorThreshold", "Counter")
                'We have gotten our Value, lets put it in the Data statistics table

                If snmpconf.MonType = MonitorType.CPU Then
                    ' CPU samples go to their own percent table instead of the monitor data table.
                    ' The Integer conversion rounds a fractional reading to the nearest whole
                    ' number: 37.6 is stored as 38. A non-numeric value throws here, so the catch
                    ' at the end of the function takes over before any threshold check runs.
                    mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, snmpconf.Device, CType(newdata.Value, Integer))
                ElseIf snmpconf.MonType = MonitorType.DiskSpace Then
                    'Do Nothing
                Else
                    ' Numeric samples are stored with an empty text column. DiskSpace monitors
                    ' write nothing in this branch, but their threshold is still evaluated below.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newdata.Value, "", newdata.DataLoss, 0)
                End If

                ' Statistics have already been written at this point, so turning thresholds off
                ' changes only alerting and never what is recorded.
                If snmpconf.EnableThreshold = True Then
                    ' A check type with no case in this Select, such as CheckHigher, leaves the
                    ' configuration untouched for numeric SNMP types.
                    Select Case snmpconf.ThresholdCheckType
                        Case ThresholdCheckType.Equal_To 'Equal To
                            ' Equals, rather than =, is used on the sample value here. The match
                            ' therefore depends on the runtime type held in Value as well as on
                            ' its number, so a boxed value of another numeric type does not
                            ' compare equal.
                            If newdata.Value.Equals(snmpconf.ThresholdValue) Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                ' CheckEvent decides whether this crossing produces an alert.
                                ' CreateAlert means a new alert is wanted, and HasAlertID means an
                                ' alert is already open and will be updated. When neither is set,
                                ' nothing is changed and ThresholdExceeded keeps its previous
                                ' value.
                                If myeventreturn.CreateAlert = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    ' The two empty strings leave the sender to build the message
                                    ' from the monitor's Legend. The sample value is converted to
                                    ' Double for the data argument.
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                ElseIf myeventreturn.HasAlertID = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"

                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                End If
                            Else
                                ' A clear needs both EnableClearThreshold and a previous raise
                                ' recorded in ThresholdExceeded. With the flag, a run of equal
                                ' samples after one non-matching value sends a single clear rather
                                ' than one per sample.
                                If snmpconf.EnableClearThreshold = True Then
                                    'if not and threshold is already reached, then send clear alert
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        ' The monitor is marked OK before the clear alert is sent.
                                        ' If the send fails, the configuration still reads as
                                        ' cleared and no retry happens on the next sample.
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "OK"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                    End If
                                End If
                            End If


                        Case ThresholdCheckType.Not_Equal_To 'Not Equal To
                            ' This is the inverse of the Equal_To test, using the same Equals
                            ' semantics. Every sample whose value or runtime type differs from
                            ' ThresholdValue counts as a crossing.
                            If Not newdata.Value.Equals(snmpconf.ThresholdValue) Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                If myeventreturn.CreateAlert = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                ElseIf myeventreturn.HasAlertID = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                End If
                            Else
                                'if not and threshold is already reached, then send clear alert
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "OK"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                    End If
                                End If
                            End If

                        Case ThresholdCheckType.Greater_Than 'Greater Than
                            ' The sample is rounded to a whole Long before it is compared. With
                            ' ThresholdValue 80, a reading of 80.4 becomes 80 and does not exceed
                            ' the threshold, while 80.6 becomes 81 and does.
                            If CType(newdata.Value, Long) > snmpconf.ThresholdValue Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                If myeventreturn.CreateAlert = True Then

                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                ElseIf myeventreturn.HasAlertID = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                End If


                            Else
                                ' Example with ThresholdValue 80: samples 85, 70 and 60 give a
                                ' raise at 85, a clear at 70, and nothing at 60, because the flag
                                ' is already False by then.
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "OK"
                                        ' The alert id is reset after the clear has been queued.
                                        ' SendSystemClearThresholdAlert resets it too, but only on
                                        ' its success path. The extra reset here also runs when
                                        ' that call returned False, so the next raise never reuses
                                        ' the cleared alert's id.
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                        'Make new alertid
                                        EventAction.ResetAlertIDAndCounter()
                                    End If
                                End If
                            End If

                        Case ThresholdCheckType.Less_Than 'Less Than
                            ' This mirrors Greater_Than, with the same rounding to Long. With
                            ' ThresholdValue 10, a reading of 9.6 rounds to 10 and is not below
                            ' the threshold.
                            If CType(newdata.Value, Long) < snmpconf.ThresholdValue Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                If myeventreturn.CreateAlert = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                ElseIf myeventreturn.HasAlertID = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                End If

                            Else
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "OK"
                                        ' As in the Greater_Than case, the reset that follows also
                                        ' covers a clear send that failed.
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                        'Make new alertid
                                        EventAction.ResetAlertIDAndCounter()
                                    End If
                                End If
                            End If



                        Case ThresholdCheckType.Activated 'Activated


                    End Select
                End If

            ElseIf newdata.DataType = "OctetString" Then
                'Check Value, if end threshold


                Select Case snmpconf.DataType
                    ' For OctetString samples the monitor's own DataType setting picks the
                    ' handling. Values 0, 2 and 3 share this branch, and value 1 takes the next
                    ' one.
                    Case 0, 2, 3
                        ' Insert Monitor Data
                        If IsNumeric(newdata.Value) Then
                            ' LastValue only advances when the text parses as a number. If "42"
                            ' arrives and then "down", the second row stores 42 again, with "down"
                            ' in the text column.
                            snmpconf.LastValue = newdata.Value
                        End If
                        ' Both the numeric LastValue and the raw text are stored, so a non-numeric
                        ' sample still leaves its text in the statistics.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, snmpconf.LastValue, newdata.Value.ToString, newdata.DataLoss, 0)
                        ' In this OctetString handling, every matching sample queues an alert. The
                        ' CheckEvent result is passed to the sender but is not tested first, and
                        ' no clear branch exists for these check types.
                        If snmpconf.EnableThreshold = True Then
                            Select Case snmpconf.ThresholdCheckType
                                Case ThresholdCheckType.Equal_To
                                    If newdata.Value.Equals(snmpconf.ThresholdValue) Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.Status = 2
                                        snmpconf.StatusText = "Threshold Reached"
                                        SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                    End If
                                Case ThresholdCheckType.Greater_Than
                                    ' The comparison runs on the raw sample value with VB's
                                    ' late-bound operators. A numeric-looking string is compared
                                    ' as a number, while other text may throw and end up in the
                                    ' catch.
                                    If newdata.Value > snmpconf.ThresholdValue Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.Status = 2
                                        snmpconf.StatusText = "Threshold Reached"
                                        SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                    Else

                                    End If

                                Case ThresholdCheckType.Less_Than
                                    If newdata.Value < snmpconf.ThresholdValue Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.Status = 2
                                        snmpconf.StatusText = "Threshold Reached"
                                        SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                    End If
                            End Select
                        End If

                    ' Only the text is kept for this data type, and the numeric column is written
                    ' as 0. A later graph of this monitor therefore shows a flat zero line.
                    Case 1
                        'Put in Monitor data but with a value of '0'
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, newdata.Value.ToString, newdata.DataLoss, 0)

                        ' This threshold handling is the same as for data types 0, 2 and 3: alerts
                        ' are sent without gating on CheckEvent, and there is no clear.
                        If snmpconf.EnableThreshold = True Then
                            Select Case snmpconf.ThresholdCheckType
                                Case ThresholdCheckType.Equal_To
                                    If newdata.Value.Equals(snmpconf.ThresholdValue) Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.Status = 2
                                        snmpconf.StatusText = "Threshold Reached"
                                        SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                    End If
                                Case ThresholdCheckType.Greater_Than
                                    If newdata.Value > snmpconf.ThresholdValue Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.Status = 2
                                        snmpconf.StatusText = "Threshold Reached"
                                        SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                    Else

                                    End If

                                Case ThresholdCheckType.Less_Than
                                    If newdata.Value < snmpconf.ThresholdValue Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.Status = 2
                                        snmpconf.StatusText = "Threshold Reached"
                                        SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                    End If
                            End Select
                        End If
                End Select

            Else

                ' Non-SNMP-typed samples reach here. Unlike the numeric branch, there is no
                ' DiskSpace exception, so every monitor type other than CPU writes a monitor data
                ' row.
                If snmpconf.MonType = MonitorType.CPU Then
                    mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, snmpconf.Device, CType(newdata.Value, Integer))
                Else
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, newdata.Value, "", newdata.DataLoss, 0)
                End If

                ' Threshold evaluation uses check types of its own in this branch. CheckHigher is
                ' handled here, but it is not handled in the numeric branch.
                If snmpconf.EnableThreshold = True Then
                    'Create Threshold event

                    Select Case snmpconf.ThresholdCheckType
                        Case ThresholdCheckType.Equal_To 'Equal To

                            If newdata.DataType = "Integer" Then newdata.Value = CType(newdata.Value, Integer)

                            If newdata.Value.Equals(snmpconf.ThresholdValue) Then

                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                ' In this path Equal_To sends whatever CheckEvent returns and
                                ' sets ThresholdExceeded, so the clear branch acts once the value
                                ' differs again.
                                snmpconf.ThresholdExceeded = True
                                snmpconf.Status = 2
                                snmpconf.StatusText = "Threshold Reached"
                                SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                            Else
                                'if not and threshold is already reached, then send clear alert
                                If snmpconf.EnableClearThreshold = True Then
                                    ' A clear is sent only once per raise, because the flag is set
                                    ' back to False before the send.
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "OK"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                    End If
                                End If
                            End If

                        Case ThresholdCheckType.Not_Equal_To 'Not Equal To

                            If newdata.DataType = "Integer" Then newdata.Value = CType(newdata.Value, Double)

                            ' Inequality again uses Equals, so a value of a different runtime type
                            ' than ThresholdValue counts as not equal.
                            If Not newdata.Value.Equals(snmpconf.ThresholdValue) Then

                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                snmpconf.Status = 2
                                snmpconf.StatusText = "Threshold Reached"

                                SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                            Else
                                'if not and threshold is already reached, then send clear alert
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "OK"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                    End If
                                End If
                            End If


                        Case ThresholdCheckType.CheckHigher
                            ' The comparison is done in Double, with no rounding. With
                            ' ThresholdValue 80, a reading of 80.4 raises here, although the
                            ' numeric branch's Greater_Than would round it to 80 and stay quiet.
                            If CType(newdata.Value, Double) > snmpconf.ThresholdValue Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                ' The raise is recorded regardless of CheckEvent's CreateAlert and
                                ' HasAlertID flags. Every sample above the threshold queues an
                                ' alert that carries whatever counts CheckEvent returned.
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                            Else

                                ' Status text here is "Ok", not the "OK" used in the numeric
                                ' branch. Any code that compares StatusText must accept both.
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then

                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "Ok"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                    End If
                                End If

                            End If

                        Case ThresholdCheckType.Less_Than 'Less Than
                            ' This is a Double comparison like CheckHigher. A sample of 9.6
                            ' against a threshold of 10 raises.
                            If CType(newdata.Value, Double) < snmpconf.ThresholdValue Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                snmpconf.ThresholdExceeded = True
                                snmpconf.Status = 2
                                snmpconf.StatusText = "Threshold Reached"
                                SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                            Else

                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "Ok"
                                        ' The reset that follows runs even when the clear send
                                        ' failed, so the next raise still gets a fresh alert id.
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                        'Make new alertid
                                        EventAction.ResetAlertIDAndCounter()
                                    End If
                                End If

                            End If

                        Case ThresholdCheckType.Greater_Than


                    End Select
                End If
            End If

            ' The same configuration object is returned on both success and failure.
            Return snmpconf

        Catch ex As Exception
            ' On any exception, such as a non-numeric value reaching a Long or Double conversion,
            ' the error is logged and the configuration is returned with whatever was already
            ' changed. Statistics written and flags set before the failure remain in place.
            ServerDBlog.SendErrorMessage("checkSNMPMonitorThreshold", ex.Message)
            Return snmpconf
        End Try

    End Function

    ''' <summary>
    ''' Evaluates a sample that carries a plain .NET type name rather than an SNMP type. It handles
    ''' "Integer" with numeric thresholds and "String" against ThresholdStrValue. No statistics are
    ''' written here. "Boolean" and any other type return the configuration unchanged.
    ''' </summary>
    Public Function checkMonitorThreshold(ByVal snmpconf As SNMPMonitorConfiguration, ByVal newdata As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings, ByVal StatTime As Long, ByVal EventAction As mLogMessageEventAction) As SNMPMonitorConfiguration
        Try

            ' The type name must match exactly; a sample typed "Int32" or "Long" is not evaluated
            ' at all.
            If newdata.DataType = "Integer" Then

                If snmpconf.EnableThreshold = True Then


                    Select Case snmpconf.ThresholdCheckType
                        Case ThresholdCheckType.Equal_To

                            ' The sample is converted to Long before comparing with =, so "7" and
                            ' 7 both match a threshold of 7. This differs from the Equals-based
                            ' test in checkSNMPMonitorThreshold.
                            Dim tmpval As Long = CType(newdata.Value, Long)
                            If tmpval = snmpconf.ThresholdValue Then

                                Dim myeventreturn As New LogMessageEventReturn

                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                If myeventreturn.CreateAlert = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                ElseIf myeventreturn.HasAlertID = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                End If


                            Else
                                ' A clear is only possible after a gated raise that set
                                ' ThresholdExceeded. If CheckEvent returned neither flag on the
                                ' raise, no clear follows either.
                                If snmpconf.EnableClearThreshold = True Then

                                    'if not and threshold is already reached, then send clear alert
                                    If snmpconf.ThresholdExceeded = True Then

                                        Dim myeventreturn As New LogMessageEventReturn

                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")

                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "Ok"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)

                                    End If
                                End If
                            End If

                        ' Activated shares Greater_Than's test, so with ThresholdValue 0 any
                        ' positive reading raises it. The senders also word both types as "than"
                        ' in their messages.
                        Case ThresholdCheckType.Greater_Than, ThresholdCheckType.Activated
                            ' Like the SNMP numeric branch, this rounds to Long first. A value of
                            ' 0.4 becomes 0 and does not exceed a threshold of 0.
                            If CType(newdata.Value, Long) > snmpconf.ThresholdValue Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                If myeventreturn.CreateAlert = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                ElseIf myeventreturn.HasAlertID = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                End If

                            Else
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "Ok"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                    End If
                                End If
                            End If
                        Case ThresholdCheckType.Less_Than
                            If CType(newdata.Value, Long) < snmpconf.ThresholdValue Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                If myeventreturn.CreateAlert = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                ElseIf myeventreturn.HasAlertID = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                End If

                            Else
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "Ok"
                                        ' Only the Less_Than and InActivated clears are followed
                                        ' by this extra reset; the Equal_To, Greater_Than and
                                        ' Not_Equal_To clears here rely on the reset inside
                                        ' SendSystemClearThresholdAlert.
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                        'Make new alertid
                                        EventAction.ResetAlertIDAndCounter()
                                    End If
                                End If
                            End If

                        ' InActivated uses the same strictly-less test as Less_Than. With
                        ' ThresholdValue 1, a reading of 0 raises it.
                        Case ThresholdCheckType.InActivated
                            If CType(newdata.Value, Long) < snmpconf.ThresholdValue Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                If myeventreturn.CreateAlert = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                ElseIf myeventreturn.HasAlertID = True Then
                                    snmpconf.ThresholdExceeded = True
                                    snmpconf.Status = 2
                                    snmpconf.StatusText = "Threshold Reached"
                                    SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                End If

                            Else
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "Ok"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                        'Make new alertid
                                        EventAction.ResetAlertIDAndCounter()
                                    End If
                                End If
                            End If

                        Case ThresholdCheckType.Not_Equal_To
                            ' Not_Equal_To raises on every differing sample, without checking
                            ' CreateAlert or HasAlertID.
                            If Not CType(newdata.Value, Long) = snmpconf.ThresholdValue Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                            Else
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "Ok"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                    End If
                                End If
                            End If
                    End Select
                End If

            ElseIf newdata.DataType = "String" Then

                ' For string samples, Equal_To compares text with text. Greater_Than and Less_Than
                ' instead parse both sides as numbers.
                If snmpconf.EnableThreshold = True Then

                    Select Case snmpconf.ThresholdCheckType
                        Case ThresholdCheckType.Equal_To
                            ' String Equals is ordinal and case-sensitive, so "Stopped" does not
                            ' match "stopped" or "Stopped " with a trailing space.
                            If newdata.Value.Equals(snmpconf.ThresholdStrValue) Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                snmpconf.ThresholdExceeded = True
                                snmpconf.Status = 2
                                snmpconf.StatusText = "Threshold Reached"
                                ' The data argument is 0, and ThresHoldStr is empty. State legends
                                ' in the sender therefore print an empty state, and numeric
                                ' legends print 0 as the monitored value.
                                SendSystemThresholdAlert("", "", snmpconf, 0, DeviceConfiguration, myeventreturn, EventAction)

                            Else
                                If snmpconf.EnableClearThreshold = True Then
                                    If snmpconf.ThresholdExceeded = True Then
                                        Dim myeventreturn As New LogMessageEventReturn
                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        snmpconf.ThresholdExceeded = False
                                        snmpconf.Status = 1
                                        snmpconf.StatusText = "Ok"
                                        SendSystemClearThresholdAlert("", "", snmpconf, newdata.Value, DeviceConfiguration, myeventreturn, EventAction)
                                    End If
                                End If
                            End If

                        Case ThresholdCheckType.Greater_Than
                            ' ThresholdStrValue must hold a number here. Text such as "high"
                            ' throws during conversion, and the catch returns the configuration
                            ' unchanged for this sample.
                            If CType(newdata.Value, Long) > CType(snmpconf.ThresholdStrValue, Double) Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                ' Only Status is set on this path. StatusText and
                                ' ThresholdExceeded keep their previous values, and no clear
                                ' branch exists for these two check types.
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, 0, DeviceConfiguration, myeventreturn, EventAction)

                            Else


                            End If
                        Case ThresholdCheckType.Less_Than
                            If CType(newdata.Value, Long) < CType(snmpconf.ThresholdStrValue, Double) Then
                                Dim myeventreturn As New LogMessageEventReturn
                                'Message generated or not
                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, 0, DeviceConfiguration, myeventreturn, EventAction)
                            End If

                    End Select
                End If

            ElseIf newdata.DataType = "Boolean" Then


            End If
            ' Configurations for unhandled data types come back exactly as they were passed in.
            Return snmpconf

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("checkSNMPMonitorThreshold", ex.Message)
            Return snmpconf
        End Try

    End Function

    ''' <summary>
    ''' Evaluates an already-numeric reading, such as one produced by a system or service monitor,
    ''' against ThresholdValue. The raise and clear rules match the gated form used elsewhere in
    ''' this module. No statistics are written.
    ''' </summary>
    Public Function checkSystemMonitorThreshold(ByVal snmpconf As SNMPMonitorConfiguration, ByVal newdata As Double, ByVal DeviceConfiguration As DeviceSettings, ByVal StatTime As Long, ByVal EventAction As mLogMessageEventAction) As SNMPMonitorConfiguration
        Try

            If snmpconf.EnableThreshold = True Then

                Select Case snmpconf.ThresholdCheckType
                    Case ThresholdCheckType.Not_Equal_To


                        ' The test uses exact equality on Double, with no tolerance. A computed
                        ' 79.999999 does not equal a threshold of 80.
                        If Not newdata.Equals(snmpconf.ThresholdValue) Then

                            Dim myeventreturn As New LogMessageEventReturn
                            'Message generated or not
                            myeventreturn = EventAction.CheckEvent(Date.Now, "")
                            ' The raise is gated: if CheckEvent sets neither CreateAlert nor
                            ' HasAlertID, the monitor keeps its previous status and no alert is
                            ' queued.
                            If myeventreturn.CreateAlert = True Then
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                            ElseIf myeventreturn.HasAlertID = True Then
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                            End If

                        Else
                            ' The clear path runs only after a gated raise, and it sets the flag
                            ' back before sending so that the clear is sent once.
                            If snmpconf.EnableClearThreshold = True Then

                                'if not and threshold is already reached, then send clear alert
                                If snmpconf.ThresholdExceeded = True Then

                                    Dim myeventreturn As New LogMessageEventReturn
                                    'Message generated or not
                                    myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                    snmpconf.ThresholdExceeded = False
                                    snmpconf.StatusText = "Ok"
                                    snmpconf.Status = 1
                                    SendSystemClearThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)

                                End If
                            End If
                        End If
                    Case ThresholdCheckType.Equal_To
                        If newdata.Equals(snmpconf.ThresholdValue) Then

                            Dim myeventreturn As New LogMessageEventReturn
                            'Message generated or not
                            myeventreturn = EventAction.CheckEvent(Date.Now, "")
                            If myeventreturn.CreateAlert = True Then
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                            ElseIf myeventreturn.HasAlertID = True Then
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                            End If

                        Else
                            If snmpconf.EnableClearThreshold = True Then
                                'if not and threshold is already reached, then send clear alert
                                If snmpconf.ThresholdExceeded = True Then

                                    Dim myeventreturn As New LogMessageEventReturn
                                    'Message generated or not
                                    myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                    snmpconf.ThresholdExceeded = False
                                    snmpconf.StatusText = "Ok"
                                    snmpconf.Status = 1
                                    SendSystemClearThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)

                                End If
                            End If
                        End If
                    Case ThresholdCheckType.Greater_Than
                        ' This is a strict comparison in Double. A reading exactly equal to
                        ' ThresholdValue is treated as normal and can trigger a clear.
                        If newdata > snmpconf.ThresholdValue Then
                            Dim myeventreturn As New LogMessageEventReturn
                            'Message generated or not
                            myeventreturn = EventAction.CheckEvent(Date.Now, "")
                            If myeventreturn.CreateAlert = True Then
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                            ElseIf myeventreturn.HasAlertID = True Then
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                            End If

                        Else
                            ' Example with ThresholdValue 90 (percent): 95 raises, 90 clears, and
                            ' 85 does nothing more.
                            If snmpconf.EnableClearThreshold = True Then
                                If snmpconf.ThresholdExceeded = True Then
                                    Dim myeventreturn As New LogMessageEventReturn
                                    'Message generated or not
                                    myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                    snmpconf.ThresholdExceeded = False
                                    snmpconf.StatusText = "Ok"
                                    snmpconf.Status = 1

                                    SendSystemClearThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                                End If
                            End If
                        End If
                    Case ThresholdCheckType.Less_Than
                        ' A reading exactly equal to ThresholdValue falls into the clear branch,
                        ' not the raise branch.
                        If newdata < snmpconf.ThresholdValue Then
                            Dim myeventreturn As New LogMessageEventReturn
                            'Message generated or not
                            myeventreturn = EventAction.CheckEvent(Date.Now, "")
                            If myeventreturn.CreateAlert = True Then
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                            ElseIf myeventreturn.HasAlertID = True Then
                                snmpconf.ThresholdExceeded = True
                                snmpconf.StatusText = "Threshold Reached"
                                snmpconf.Status = 2
                                SendSystemThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                            End If

                        Else
                            If snmpconf.EnableClearThreshold = True Then
                                If snmpconf.ThresholdExceeded = True Then

                                    Dim myeventreturn As New LogMessageEventReturn
                                    'Message generated or not
                                    myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                    snmpconf.ThresholdExceeded = False
                                    snmpconf.StatusText = "Ok"
                                    snmpconf.Status = 1
                                    SendSystemClearThresholdAlert("", "", snmpconf, newdata, DeviceConfiguration, myeventreturn, EventAction)
                                End If
                            End If
                        End If

                    Case ThresholdCheckType.Activated 'Activated

                    Case ThresholdCheckType.InActivated

                End Select
            End If
            ' Activated and InActivated leave the configuration unchanged in this function.
            Return snmpconf
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("checkSystemMonitorThreshold", ex.Message)
            Return snmpconf
        End Try
    End Function

    ''' <summary>
    ''' Handles a text reading for monitors whose threshold lists several alerting states separated
    ''' by "/". It evaluates only the Equal_To check type. A reading matching any listed state
    ''' raises, and a reading equal to ClearThresholdStrValue clears an earlier raise.
    ''' </summary>
    Public Function checkStringBasedMonitorThreshold(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StringVal As String, ByVal DeviceConfiguration As DeviceSettings, ByVal StatTime As Long, ByVal EventAction As mLogMessageEventAction) As SNMPMonitorConfiguration
        Dim ThresHoldStrArray As ArrayList
        Dim myeventreturn As LogMessageEventReturn
        Try

            If snmpconf.EnableThreshold = True Then

                Select Case snmpconf.ThresholdCheckType
                    Case ThresholdCheckType.Equal_To

                        ' Get Array of String Value
                        ThresHoldStrArray = getThresHoldStrings(snmpconf.ThresholdStrValue)

                        ' The array is Nothing only when splitting failed. In that case no status
                        ' is changed and no alert is sent.
                        If Not IsNothing(ThresHoldStrArray) Then
                            For Each Strtmp As String In ThresHoldStrArray
                                ' An empty reading is tested inside the loop, so it is reported
                                ' once for each listed state and never alerts. Status 0 with
                                ' "Value = nothing" then stays on the configuration.
                                If String.IsNullOrEmpty(StringVal) Then
                                    snmpconf.Status = 0
                                    snmpconf.StatusText = "Value = nothing"
                                Else
                                    'Now check the threshold
                                    If StringVal.Equals(Strtmp) Then

                                        ' A match raises with the gated rule used elsewhere. If
                                        ' the list contains a value twice, as in "Down/Down", a
                                        ' single reading queues two alerts.
                                        myeventreturn = New LogMessageEventReturn

                                        'Message generated or not
                                        myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                        If myeventreturn.CreateAlert = True Then
                                            snmpconf.ThresholdExceeded = True
                                            snmpconf.Status = 2
                                            snmpconf.StatusText = "Threshold Reached"
                                            ' The matched state is passed as ThresHoldStr, so
                                            ' state legends in the sender name the exact state
                                            ' that fired.
                                            SendSystemThresholdAlert("", Strtmp, snmpconf, 0, DeviceConfiguration, myeventreturn, EventAction)
                                        ElseIf myeventreturn.HasAlertID = True Then
                                            snmpconf.ThresholdExceeded = True
                                            snmpconf.Status = 2
                                            snmpconf.StatusText = "Threshold Reached"
                                            SendSystemThresholdAlert("", Strtmp, snmpconf, 0, DeviceConfiguration, myeventreturn, EventAction)
                                        End If


                                    ElseIf StringVal.Equals(snmpconf.ClearThresholdStrValue) Then

                                        ' The clear test is repeated for each listed state, but it
                                        ' fires only once. With the list "Stopped/Paused" and
                                        ' clear value "Running", a reading of "Running" clears on
                                        ' the first pass; on the second pass ThresholdExceeded is
                                        ' already False.
                                        If snmpconf.EnableClearThreshold = True Then

                                            'if not and threshold is already reached, then send clear alert
                                            If snmpconf.ThresholdExceeded = True Then

                                                myeventreturn = New LogMessageEventReturn

                                                'Message generated or not
                                                myeventreturn = EventAction.CheckEvent(Date.Now, "")
                                                snmpconf.ThresholdExceeded = False
                                                snmpconf.Status = 1
                                                snmpconf.StatusText = "Ok"
                                                ' The clear message for state legends takes its text
                                                ' from ClearThresholdStrValue, so no state string
                                                ' needs to be passed here.
                                                SendSystemClearThresholdAlert("", "", snmpconf, 0, DeviceConfiguration, myeventreturn, EventAction)

                                            End If
                                        End If
                                    End If

                                End If
                            Next

                        End If


                End Select
            End If

            Return snmpconf

        Catch ex As Exception
            ServerDBlog.SendErrorMessage("checkStringBasedMonitorThreshold ", ex.Message)
            Return snmpconf
        Finally
            ' Setting the locals to Nothing here does not affect the configuration already chosen
            ' as the return value.
            myeventreturn = Nothing
            ThresHoldStrArray = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits a "/"-separated threshold setting into its individual values, keeping them in order
    ''' and without trimming. It returns Nothing only if splitting throws.
    ''' </summary>
    Public Function getThresHoldStrings(ByVal ThresHoldStrValue As String) As ArrayList
        Dim tmplist As New ArrayList
        Dim tmpstr() As String

        Try
            ' VB's Split keeps empty and padded pieces. "Stopped/Paused" gives "Stopped" and
            ' "Paused", "A//B" gives "A", "" and "B", and "Down / Up" gives "Down " and " Up". A
            ' Nothing or empty setting yields one empty element.
            tmpstr = Split(ThresHoldStrValue, "/")
            Dim i As Integer = 0
            For i = 0 To tmpstr.Count - 1
                tmplist.Add(tmpstr(i).ToString)
            Next
            ' The list reference is returned before Finally runs, so clearing tmplist there does
            ' not empty what the caller receives.
            Return tmplist
        Catch
            Return Nothing
        Finally
            tmplist = Nothing
            tmpstr = Nothing
        End Try
    End Function

#End Region

#Region "Send Threshold Alerts"

    ''' <summary>
    ''' Builds and queues a threshold alert for an SNMP_Data sample, keyed to the monitor's OID.
    ''' When AlertID is empty a new alert is created and mapped; otherwise, whether the alert is
    ''' created or updated depends on eventreturn.HasAlertID. It returns True once the record is
    ''' built, even if no queue exists, and False on any exception.
    ''' </summary>
    Public Function SendThresholdAlert(ByVal AlertStr As String, ByVal EventStr As String, ByVal Monitor As SNMPMonitorConfiguration, ByVal data As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings, ByVal eventreturn As LogMessageEventReturn, Optional ByVal AlertID As String = "") As Boolean
        Dim Alert As DbQueueData
        Dim eventID As String
        Try

            Alert = New DbQueueData
            Alert.Device = INET_NTOA(Monitor.Device)
            Alert.EventTag = Monitor.OID

            Alert.Alerdescription = Monitor.Description
            Alert.AlertSeverity = Monitor.AlertSeverityLevel
            Alert.AlertResolution = 0
            ' Each timestamp is built from ToShortTimeString, which normally drops seconds, so
            ' these times have minute resolution. The system senders use ToLongTimeString instead.
            ' Date.Now is read separately for each field.
            Alert.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            Alert.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            Alert.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            Alert.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)

            'should be childID
            Alert.EventChildID = Monitor.MonitorID
            Alert.Severity = Monitor.AlertSeverityLevel
            Alert.Facility = 20

            ' The enum name is placed into the text as it stands. With Greater_Than, 80 and 85 the
            ' message reads: Threshold for Monitor 'Disk' is Greater_Than than '80' , monitored
            ' value is '85'. For check types not listed, EventStr keeps the caller's text.
            If Monitor.ThresholdCheckType = ThresholdCheckType.Greater_Than Or Monitor.ThresholdCheckType = ThresholdCheckType.Activated Then
                EventStr = "Threshold for Monitor '" & Monitor.Description & "' is " & Monitor.ThresholdCheckType.ToString & " than '" & Monitor.ThresholdValue & "' , monitored value is '" & data.Value & "'"
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Less_Than Or Monitor.ThresholdCheckType = ThresholdCheckType.InActivated Then
                EventStr = "Threshold for Monitor '" & Monitor.Description & "' is " & Monitor.ThresholdCheckType.ToString & " than '" & Monitor.ThresholdValue & "' , monitored value is '" & data.Value & "'"
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Equal_To Then
                EventStr = "Threshold for Monitor '" & Monitor.Description & "' is " & Monitor.ThresholdCheckType.ToString & " as '" & Monitor.ThresholdValue & "' , monitored value is '" & data.Value & "'"
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Not_Equal_To Then
                EventStr = "Threshold for Monitor '" & Monitor.Description & "' is " & Monitor.ThresholdCheckType.ToString & " as '" & Monitor.ThresholdValue & "' , monitored value is '" & data.Value & "'"
            End If

            ' The message passes through CheckSQLStr before it is stored in the record that is
            ' queued.
            Alert.EventMessage = CheckSQLStr(EventStr)
            Alert.DeviceType = "EVTELIN"

            'If we give a AlertID then it means that this monitor has already got the Alert and active
            If AlertID <> "" Then
                ' When a caller supplies an id, the alert is attached to it instead of starting a
                ' new one.
                Alert.AlertID = AlertID
            Else
                'Get New AlertID
                Dim newalertid As Guid = getAlertGuid()
                Alert.AlertID = newalertid.ToString
            End If


            ' Each queued record gets a fresh event id, even when it updates an existing alert.
            Alert.EventID = getAlertGuid.ToString
            eventID = Alert.EventID

            Alert.EventCount = eventreturn.EventCount
            Alert.AlertCount = eventreturn.AlertCounts

            ' Whether the alert is updated or created depends only on HasAlertID, not on whether
            ' an AlertID argument was given.
            If eventreturn.HasAlertID = True Then
                Alert.CreateUpdateAlert = True
            Else
                Alert.CreateAlert = True
                Alert.CreateEvent = True
                ' New alerts are mapped by device IP address and OID, so a later clear can find
                ' them through the alert id.
                AddAlertEventMapping(Alert.AlertID, DeviceConfiguration.IPAddress, Monitor.OID)
            End If

            ' With no ServerDBlog the record is dropped, and the function still returns True.
            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue(Alert)
            End If


            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SendThresHoldAlert ", ex.Message)
            Return False
        Finally
            Alert = Nothing
            eventID = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds and queues the clear record for an SNMP_Data monitor. It first removes the mapping of
    ''' the alert being cleared. It then creates a new alert, with its own mapping, at severity 6
    ''' and with both counts set to 1.
    ''' </summary>
    Public Function SendClearThresholdAlert(ByVal AlertStr As String, ByVal EventStr As String, ByVal Monitor As SNMPMonitorConfiguration, ByVal data As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings, ByVal eventreturn As LogMessageEventReturn) As Boolean
        Dim Alert As DbQueueData
        Dim eventID As String
        Try

            'ClearAlert
            DelAlertEventMapping(eventreturn.AlertID)

            ' The old mapping is deleted before the record is built, so it is gone even if
            ' anything after this point throws.
            Alert = New DbQueueData
            Alert.Device = INET_NTOA(Monitor.Device)
            Alert.EventTag = Monitor.OID
            Alert.Alerdescription = Monitor.Description
            ' Severity 6 is the level the notification code in this module maps to
            ' SEVERITYTYPE_CLEAR.
            Alert.AlertSeverity = 6
            Alert.AlertResolution = 0
            Alert.AlertTimeCreatedUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            Alert.TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            Alert.TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            Alert.UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            Alert.Severity = 6
            Alert.Facility = 20

            If Monitor.ThresholdCheckType = ThresholdCheckType.Greater_Than Or Monitor.ThresholdCheckType = ThresholdCheckType.Activated Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is cleared " & Monitor.ThresholdCheckType.ToString & " than '" & Monitor.ThresholdValue & "' , monitored value is '" & data.Value & "'"
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Less_Than Or Monitor.ThresholdCheckType = ThresholdCheckType.InActivated Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is cleared " & Monitor.ThresholdCheckType.ToString & " than '" & Monitor.ThresholdValue & "' , monitored value is '" & data.Value & "'"
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Equal_To Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is cleared " & Monitor.ThresholdCheckType.ToString & " as '" & Monitor.ThresholdValue & "' , monitored value is '" & data.Value & "'"
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Not_Equal_To Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is cleared " & Monitor.ThresholdCheckType.ToString & " as '" & Monitor.ThresholdValue & "' , monitored value is '" & data.Value & "'"
            End If

            Alert.EventMessage = CheckSQLStr(EventStr)
            Alert.DeviceType = "EVTELIN"

            'Get New AlertID
            Alert.EventCount = 1
            ' A clear record always gets a brand new alert id rather than reusing
            ' eventreturn.AlertID, and that new id is what gets mapped.
            Dim newalertid As Guid = getAlertGuid()
            Alert.AlertID = newalertid.ToString
            Alert.EventID = getAlertGuid.ToString
            eventID = Alert.EventID

            Alert.EventCount = 1
            Alert.AlertCount = 1
            AddAlertEventMapping(newalertid.ToString, DeviceConfiguration.IPAddress, Monitor.OID)

            Alert.CreateAlert = True
            Alert.CreateEvent = True

            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue(Alert)
            End If

            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SendClearThresHoldAlert ", ex.Message)
            Return False
        Finally
            Alert = Nothing
            eventID = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the raise alert for a numeric or state reading and queues it. The message is
    ''' assembled from the monitor's Legend, check type and monitor type. It reuses
    ''' eventreturn.AlertID when one is present, and either updates the existing alert or creates
    ''' and maps a new one. Notifications go to each entry in EventAction.EventNotificationArray
    ''' when alerting is enabled.
    ''' </summary>
    Public Function SendSystemThresholdAlert(ByVal AlertStr As String, ByVal ThresHoldStr As String, ByVal Monitor As SNMPMonitorConfiguration, ByVal data As Double, ByVal DeviceConfiguration As DeviceSettings, ByVal eventreturn As LogMessageEventReturn, ByVal EventAction As mLogMessageEventAction) As Boolean

        Dim Alert As DbQueueData
        Dim EventStr As String = ""
        ' The time is read once, with seconds, so all four timestamps on the record and the
        ' UTCTime on the notification agree.
        Dim tmpTime As Long = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)

        Try
            Alert = New DbQueueData
            Alert.Device = INET_NTOA(Monitor.Device)
            ' The event tag comes from the monitor type, not the OID, so every monitor of one type
            ' shares a tag. The OID only appears in the mapping key.
            Alert.EventTag = mdSyslogFunctions.MonTypeToEventTag(Monitor.MonType)
            Alert.Alerdescription = Monitor.Description
            Alert.AlertSeverity = Monitor.AlertSeverityLevel
            Alert.AlertResolution = 0
            Alert.AlertTimeCreatedUtcTime = tmpTime
            Alert.TimeFirstEventUtcTime = tmpTime
            Alert.TimeLastEventUtcTime = tmpTime
            Alert.EventChildID = Monitor.MonitorID
            Alert.UTCTime = tmpTime
            Alert.Severity = Monitor.AlertSeverityLevel
            Alert.Facility = 20
            Dim tmpStr As String = ""
            ' Each legend produces the tail of the message. The opening quote is added by EventStr
            ' below, and each tail must end by closing it. Keep that pairing when adding a legend,
            ' or the quotes in the message go out of balance.
            Select Case Monitor.Legend
                Case "Bytes"
                    ' All five byte legends format both values through the same CalcBytesToString
                    ' call, whatever unit prefix the legend names.
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is '" & mdSyslogFunctions.CalcBytesToString(data) & "'"
                Case "KBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is '" & mdSyslogFunctions.CalcBytesToString(data) & "'"
                Case "MBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is '" & mdSyslogFunctions.CalcBytesToString(data) & "'"
                Case "GBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is '" & mdSyslogFunctions.CalcBytesToString(data) & "'"
                Case "TBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is '" & mdSyslogFunctions.CalcBytesToString(data) & "'"
                Case "%"
                    ' For "%", a threshold of 90 and a reading of 95.5 give: 90%' , monitored
                    ' value is '95.5%'.
                    tmpStr = Monitor.ThresholdValue & "%' , monitored value is '" & data & "%'"
                Case "Service State"
                    ' State legends print the state passed in as ThresHoldStr, which
                    ' checkStringBasedMonitorThreshold sets to the matched state and the other
                    ' callers pass as empty.
                    tmpStr = ThresHoldStr & "'"
                Case "Health State"
                    tmpStr = ThresHoldStr & "'"
                Case "Service Install State"
                    ' Install state is taken from the monitor's last text value rather than from
                    ' the argument.
                    tmpStr = Monitor.LastTextValue & "'"
                Case "Process State"
                    tmpStr = ThresHoldStr & "'"
                Case "Response Code"
                    tmpStr = Monitor.ThresholdValue & "' , monitored 'Response Code' is '" & data.ToString & "'"
                Case "Monitor State"
                    ' The last status text is placed on its own paragraph after two line breaks,
                    ' so notification bodies show it separately.
                    tmpStr = ThresHoldStr & "'" & vbNewLine & vbNewLine & "Status '" & Monitor.LastTextValue & "'"
                Case "TCP Port State"
                    tmpStr = Monitor.ThresholdStrValue & "'"
                Case Else
                    ' Unlisted legends fall back to the monitor's data type. Any other data type
                    ' leaves the tail empty, so the message ends at the opening quote.
                    Select Case Monitor.DataType
                        Case MonitorDataType.NumericType
                            tmpStr = Monitor.ThresholdValue & "' , monitored value is '" & data.ToString & "'"
                        Case MonitorDataType.TextualType
                            tmpStr = Monitor.ThresholdStrValue & "'"
                    End Select

            End Select

            ' With legend "%", description CPU, Greater_Than, 90 and 95.5, the message reads:
            ' Threshold for Monitor [CPU] is Greater_Than than '90%' , monitored value is '95.5%'.
            ' Check types outside these four leave EventStr empty.
            If Monitor.ThresholdCheckType = ThresholdCheckType.Greater_Than Or Monitor.ThresholdCheckType = ThresholdCheckType.Activated Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " than '" & tmpStr
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Less_Than Or Monitor.ThresholdCheckType = ThresholdCheckType.InActivated Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " than '" & tmpStr
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Equal_To Then
                ' On-change SNMP monitors report only the legend tail, without the threshold
                ' wording.
                If Monitor.MonType = MonitorType.SnmpOnChange Then
                    EventStr = tmpStr
                Else
                    EventStr = "Threshold for Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " as '" & tmpStr
                End If
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Not_Equal_To Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " as '" & tmpStr
            End If

            ' For Certificate Expired
            Select Case Monitor.MonType
                ' For certificate monitors the message is replaced entirely, using ThresholdValue
                ' and LastValue as day counts. Example: is Less_Than than 30 Days, 'The
                ' Certificate will Expire in 12 Days'.
                Case MonitorType.HTTPS_SSL
                    Select Case Monitor.ThresholdCheckType
                        Case ThresholdCheckType.Greater_Than
                            EventStr = "Threshold for HTTPS/SSL Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " than " & Monitor.ThresholdValue & " Days, 'The Certificate will Expire in " & Monitor.LastValue & " Days'"

                        Case ThresholdCheckType.Less_Than
                            EventStr = "Threshold for HTTPS/SSL Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " than " & Monitor.ThresholdValue & " Days, 'The Certificate will Expire in " & Monitor.LastValue & " Days'"

                    End Select
                Case MonitorType.File_Last_Modified
                    Select Case Monitor.ThresholdCheckType
                        Case ThresholdCheckType.Greater_Than
                            ' The raise message formats both values with getPrettyTimeFromSeconds.
                            ' The clear message formats the same fields the same
                            ' way.
                            EventStr = "Threshold for File Last Modified Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " than " & mdSyslogFunctions.getPrettyTimeFromSeconds(CLng(Monitor.ThresholdValue)) & " monitored value is " & mdSyslogFunctions.getPrettyTimeFromSeconds(CLng(Monitor.LastValue))

                        Case ThresholdCheckType.Less_Than
                            EventStr = "Threshold for File Last Modified Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " than " & mdSyslogFunctions.getPrettyTimeFromSeconds(CLng(Monitor.ThresholdValue)) & " monitored value is " & mdSyslogFunctions.getPrettyTimeFromSeconds(CLng(Monitor.LastValue))
                    End Select
            End Select

            Alert.EventMessage = CheckSQLStr(EventStr)

            Alert.DeviceType = "EVTELIN"

            ' An empty or Nothing AlertID from CheckEvent leads to a new random alert id for this
            ' record.
            If String.IsNullOrEmpty(eventreturn.AlertID) = False Then
                Alert.AlertID = eventreturn.AlertID
            Else
                'Get New AlertID
                Dim newalertid As Guid = getAlertGuid()
                Alert.AlertID = newalertid.ToString
            End If

            ' A fresh event id is generated for every call, so repeated raises on one alert each
            ' add a distinct event.
            Alert.EventID = getAlertGuid.ToString
            Dim eventID As String = Alert.EventID

            Alert.EventCount = eventreturn.EventCount
            Alert.AlertCount = eventreturn.AlertCounts

            ' When the alert already exists, the record only updates it. Notifications are
            ' repeated on updates only for SnmpOnChange monitors; other types notify once, when
            ' the alert is first created.
            If eventreturn.HasAlertID = True Then
                Alert.CreateUpdateAlert = True

                If Monitor.MonType = MonitorType.SnmpOnChange Then
                    If EventAction.AlertEnabled = True Then
                        eventreturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                        eventreturn.DeviceName = DeviceConfiguration.HostName
                        eventreturn.UTCTime = tmpTime
                        If EventAction.EventNotificationEnabled = True Then
                            Dim ThisSeverity As SeverityTypes
                            ' Only levels 1, 4 and 6 are mapped. Any other AlertSeverityLevel
                            ' leaves ThisSeverity at SeverityTypes' default value for the
                            ' notification.
                            Select Case Alert.AlertSeverity
                                Case 1
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_CRITICAL
                                Case 4
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_WARNING
                                Case 6
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_CLEAR
                            End Select
                            ' One notification is sent for each entry in the notification array.
                            ' An exception from any of them skips the remaining entries and the
                            ' queueing, and the function returns False.
                            For Each NotifString As String In EventAction.EventNotificationArray
                                AlertByNotification(NotifString, EventStr, eventreturn, ThisSeverity)
                            Next
                        End If
                    End If
                End If


            Else
                ' A new alert is created together with its first event.
                Alert.CreateAlert = True
                Alert.CreateEvent = True
                ' The mapping key joins the monitor-type tag and the OID, for example a tag T with
                ' OID 5 gives T_5. This differs from the bare OID used by SendThresholdAlert.
                AddAlertEventMapping(eventreturn.AlertID, DeviceConfiguration.IPAddress, String.Concat(mdSyslogFunctions.MonTypeToEventTag(Monitor.MonType), "_", Monitor.OID.ToString))


                ' The notification carries the device address, host name and this call's
                ' timestamp, copied into eventreturn before sending.
                If EventAction.AlertEnabled = True Then

                    eventreturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                    eventreturn.DeviceName = DeviceConfiguration.HostName
                    eventreturn.UTCTime = tmpTime
                    If EventAction.EventNotificationEnabled = True Then
                        For Each NotifString As String In EventAction.EventNotificationArray
                            Dim ThisSeverity As SeverityTypes
                            Select Case Alert.AlertSeverity
                                Case 1
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_CRITICAL
                                Case 4
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_WARNING
                                Case 6
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_CLEAR
                            End Select
                            AlertByNotification(NotifString, EventStr, eventreturn, ThisSeverity)
                        Next
                    End If

                End If

            End If

            ' Notifications have been sent before the record is queued, so a missing ServerDBlog
            ' still lets the notifications go out while the alert is dropped.
            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue(Alert)
            End If

            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SendSystemThresHoldAlert ", ex.Message)
            Return False
        Finally
            Alert = Nothing
            EventStr = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds and queues the clear record for a threshold raised by SendSystemThresholdAlert. It
    ''' updates the same alert at severity 6 and always sends notifications when alerting is
    ''' enabled. It then removes the alert's mapping and resets EventAction, so the next crossing
    ''' opens a new alert.
    ''' </summary>
    Public Function SendSystemClearThresholdAlert(ByVal AlertStr As String, ByVal EventStr As String, ByVal Monitor As SNMPMonitorConfiguration, ByVal data As Double, ByVal DeviceConfiguration As DeviceSettings, ByVal eventreturn As LogMessageEventReturn, ByVal EventAction As mLogMessageEventAction) As Boolean
        Dim Alert As DbQueueData
        ' As in the raise sender, a single timestamp with seconds is shared by the record and the
        ' notification.
        Dim tmpTime As Long = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
        Try
            Alert = New DbQueueData
            Alert.Device = INET_NTOA(Monitor.Device)
            Alert.EventTag = mdSyslogFunctions.MonTypeToEventTag(Monitor.MonType)
            Alert.Alerdescription = Monitor.Description
            ' Severity is fixed at 6 whatever the monitor's configured level, so notifications
            ' from this function always map to SEVERITYTYPE_CLEAR.
            Alert.AlertSeverity = 6
            Alert.AlertResolution = 0
            Alert.AlertTimeCreatedUtcTime = tmpTime
            Alert.TimeFirstEventUtcTime = tmpTime
            Alert.TimeLastEventUtcTime = tmpTime
            Alert.UTCTime = tmpTime
            'should be childID
            Alert.EventChildID = Monitor.MonitorID
            Alert.Severity = 6
            Alert.Facility = 20


            'Clear Threshold:

            Dim tmpStr As String = ""
            ' State legends print ClearThresholdStrValue, the state that cleared the alert.
            ' "Service Install State" and "Monitor State" have no case here, so they fall through
            ' to the data-type fallback.
            Select Case Monitor.Legend
                Case "Bytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "KBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "MBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "GBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "TBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "%"
                    tmpStr = Monitor.ThresholdValue & "%' , monitored value is '" & data & "%'"
                Case "Service State"
                    tmpStr = Monitor.ClearThresholdStrValue & "'"
                Case "Health State"
                    tmpStr = Monitor.ClearThresholdStrValue & "'"
                Case "Process State"
                    tmpStr = Monitor.ClearThresholdStrValue & "'"
                Case "Response Code"
                    tmpStr = Monitor.ThresholdValue & "' , monitored 'Response Code' is " & data.ToString
                Case "TCP Port State"
                    tmpStr = Monitor.ClearThresholdStrValue & "'"
                ' Certificate monitors use the "Days" legend. With ThresholdValue 30 and a reading
                ' of 45 the tail reads: 30' , monitored 'Expiry in' is 45.
                Case "Days" 'Certificate Expired case
                    tmpStr = Monitor.ThresholdValue & "' , monitored 'Expiry in' is " & data.ToString
                Case Else
                    Select Case Monitor.DataType
                        Case MonitorDataType.NumericType
                            tmpStr = Monitor.ThresholdValue & "' , monitored value is '" & data.ToString & "'"
                        Case MonitorDataType.TextualType
                            tmpStr = Monitor.ClearThresholdStrValue & "'"
                    End Select

            End Select

            ' Only these four check types get wording; CheckHigher, Activated and InActivated keep
            ' the caller's EventStr, which the check functions pass as empty.
            If Monitor.ThresholdCheckType = ThresholdCheckType.Greater_Than Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is cleared " & Monitor.ThresholdCheckType.ToString & " than '" & tmpStr
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Less_Than Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is cleared " & Monitor.ThresholdCheckType.ToString & " than '" & tmpStr
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Equal_To Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is cleared " & Monitor.ThresholdCheckType.ToString & " as '" & tmpStr
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Not_Equal_To Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is cleared " & Monitor.ThresholdCheckType.ToString & " as '" & tmpStr
            End If
            ' For HTTPS_SSL Certificate Expired
            Select Case Monitor.MonType
                ' Certificate clears are reworded around ClearThresholdValue, not ThresholdValue,
                ' so both settings must be filled for the message to make sense.
                Case MonitorType.HTTPS_SSL
                    Select Case Monitor.ThresholdCheckType
                        Case ThresholdCheckType.Greater_Than
                            EventStr = "Threshold for HTTPS/SSL Monitor [" & Monitor.Description & "] is cleared, 'The Certificate will Expire in more than " & Monitor.ClearThresholdValue & " Days'"
                        Case ThresholdCheckType.Less_Than
                            EventStr = "Threshold for HTTPS/SSL Monitor [" & Monitor.Description & "] is cleared, 'The Certificate will Expire in " & Monitor.ThresholdCheckType.ToString & " than " & Monitor.ClearThresholdValue & " Days'"

                    End Select
                Case MonitorType.File_Last_Modified
                    Select Case Monitor.ThresholdCheckType
                        Case ThresholdCheckType.Greater_Than
                            EventStr = "Threshold for File Last Modified Monitor [" & Monitor.Description & "] is cleared, " & Monitor.ThresholdCheckType.ToString & " than " & mdSyslogFunctions.getPrettyTimeFromSeconds(CLng(Monitor.ThresholdValue)) & " monitored value is " & mdSyslogFunctions.getPrettyTimeFromSeconds(CLng(Monitor.LastValue))

                        Case ThresholdCheckType.Less_Than
                            EventStr = "Threshold for File Last Modified Monitor [" & Monitor.Description & "] is cleared, " & Monitor.ThresholdCheckType.ToString & " than " & mdSyslogFunctions.getPrettyTimeFromSeconds(CLng(Monitor.ThresholdValue)) & " monitored value is " & mdSyslogFunctions.getPrettyTimeFromSeconds(CLng(Monitor.LastValue))
                    End Select
            End Select
            Alert.EventMessage = CheckSQLStr(EventStr)
            Alert.DeviceType = "EVTELIN"

            ' Reusing the raised alert's id turns this record into an update of that alert rather
            ' than a new one.
            If eventreturn.AlertID <> "" Then
                Alert.AlertID = eventreturn.AlertID
            Else
                'Get New AlertID
                Dim newalertid As Guid = getAlertGuid()
                Alert.AlertID = newalertid.ToString
            End If

            ' Add Alert's Event
            Alert.EventID = getAlertGuid.ToString
            Dim eventID As String = Alert.EventID

            Alert.EventCount = eventreturn.EventCount
            Alert.AlertCount = eventreturn.AlertCounts

            ' Update Alert Severity
            Alert.CreateUpdateAlert = True


            ' Unlike the raise sender, this notifies on every clear, without testing HasAlertID.
            If EventAction.AlertEnabled = True Then
                eventreturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                eventreturn.DeviceName = DeviceConfiguration.HostName
                eventreturn.UTCTime = tmpTime

                'Depending on Event/Notification Status
                If EventAction.EventNotificationEnabled = True Then
                    For Each NotifString As String In EventAction.EventNotificationArray
                        Dim ThisSeverity As SeverityTypes
                        Select Case Alert.AlertSeverity
                            Case 1
                                ThisSeverity = SeverityTypes.SEVERITYTYPE_CRITICAL
                            Case 4
                                ThisSeverity = SeverityTypes.SEVERITYTYPE_WARNING
                            Case 6
                                ThisSeverity = SeverityTypes.SEVERITYTYPE_CLEAR
                        End Select
                        AlertByNotification(NotifString, EventStr, eventreturn, ThisSeverity)
                    Next
                End If

            End If

            ' The order is queue the update, delete the mapping, then reset EventAction. If the
            ' queue call throws, the mapping and the counter remain, and the function returns
            ' False.
            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue(Alert)
            End If

            ' The mapping is removed by the alert id from CheckEvent, the same id the raise sender
            ' mapped for new alerts.
            DelAlertEventMapping(eventreturn.AlertID)

            'Make new alertid
            EventAction.ResetAlertIDAndCounter()

            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SendSystemClearThresHoldAlert ", ex.Message)
            Return False
        Finally
            Alert = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a threshold record like SendSystemThresholdAlert, with these differences: it has
    ''' fewer legends, no certificate or file-age rewording, and no SnmpOnChange case. Notifications
    ''' go out only when a new alert is created, and updates are queued silently.
    ''' </summary>
    Public Function SendSystemThresholdEvent(ByVal AlertStr As String, ByVal ThresHoldStr As String, ByVal Monitor As SNMPMonitorConfiguration, ByVal data As Double, ByVal DeviceConfiguration As DeviceSettings, ByVal eventreturn As LogMessageEventReturn, ByVal EventAction As mLogMessageEventAction) As Boolean

        Dim Alert As DbQueueData
        Dim EventStr As String = ""
        Dim tmpTime As Long = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
        Try
            Alert = New DbQueueData
            Alert.Device = INET_NTOA(Monitor.Device)
            Alert.EventTag = mdSyslogFunctions.MonTypeToEventTag(Monitor.MonType)
            Alert.Alerdescription = Monitor.Description
            Alert.AlertSeverity = Monitor.AlertSeverityLevel
            Alert.AlertResolution = 0
            Alert.AlertTimeCreatedUtcTime = tmpTime
            Alert.TimeFirstEventUtcTime = tmpTime
            Alert.TimeLastEventUtcTime = tmpTime
            Alert.EventChildID = Monitor.MonitorID
            Alert.UTCTime = tmpTime
            Alert.Severity = Monitor.AlertSeverityLevel
            Alert.Facility = 20

            Dim tmpStr As String = ""
            ' There is no "%" or "Health State" case here, so those legends use the data-type
            ' fallback. A percent reading then appears without a percent sign.
            Select Case Monitor.Legend
                Case "Bytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "KBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "MBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "GBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "TBytes"
                    tmpStr = mdSyslogFunctions.CalcBytesToString(Monitor.ThresholdValue) & "' , monitored value is " & mdSyslogFunctions.CalcBytesToString(data)
                Case "Service State"
                    tmpStr = ThresHoldStr & "'"
                Case "Service Install State"
                    tmpStr = ThresHoldStr & "'"
                Case "Process State"
                    tmpStr = ThresHoldStr & "'"
                Case "Response Code"
                    tmpStr = Monitor.ThresholdValue & "' , monitored 'Response Code' is " & data.ToString
                Case "Monitor State"
                    tmpStr = ThresHoldStr & "'" & vbNewLine & vbNewLine & "Status " & Monitor.LastTextValue
                Case "TCP Port State"
                    tmpStr = Monitor.ThresholdStrValue & "'"
                Case Else
                    Select Case Monitor.DataType
                        Case MonitorDataType.NumericType
                            tmpStr = Monitor.ThresholdValue & "' , monitored value is " & data.ToString
                        Case MonitorDataType.TextualType
                            tmpStr = Monitor.ThresholdStrValue & "'"
                    End Select
            End Select

            ' Activated and InActivated have no wording here, so the message is empty for those
            ' check types.
            If Monitor.ThresholdCheckType = ThresholdCheckType.Greater_Than Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " than '" & tmpStr
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Less_Than Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " than '" & tmpStr
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Equal_To Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " as '" & tmpStr
            ElseIf Monitor.ThresholdCheckType = ThresholdCheckType.Not_Equal_To Then
                EventStr = "Threshold for Monitor [" & Monitor.Description & "] is " & Monitor.ThresholdCheckType.ToString & " as '" & tmpStr
            End If

            Alert.EventMessage = CheckSQLStr(EventStr)
            Alert.DeviceType = "EVTELIN"

            If String.IsNullOrEmpty(eventreturn.AlertID) = False Then
                Alert.AlertID = eventreturn.AlertID
            Else
                'Get New AlertID
                Dim newalertid As Guid = getAlertGuid()
                Alert.AlertID = newalertid.ToString
            End If


            Alert.EventID = getAlertGuid.ToString
            Dim eventID As String = Alert.EventID

            Alert.EventCount = eventreturn.EventCount
            Alert.AlertCount = eventreturn.AlertCounts

            ' Existing alerts are updated without notifying anyone, whatever the monitor type.
            If eventreturn.HasAlertID = True Then
                Alert.CreateUpdateAlert = True
            Else
                Alert.CreateAlert = True
                Alert.CreateEvent = True
                AddAlertEventMapping(eventreturn.AlertID, DeviceConfiguration.IPAddress, String.Concat(mdSyslogFunctions.MonTypeToEventTag(Monitor.MonType), "_", Monitor.OID.ToString))

                If EventAction.AlertEnabled = True Then

                    eventreturn.DeviceIPAddress = DeviceConfiguration.IPAddress
                    eventreturn.DeviceName = DeviceConfiguration.HostName
                    eventreturn.UTCTime = tmpTime
                    If EventAction.EventNotificationEnabled = True Then
                        Dim ThisSeverity As SeverityTypes
                        For Each NotifString As String In EventAction.EventNotificationArray
                            Select Case Alert.AlertSeverity
                                Case 1
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_CRITICAL
                                Case 4
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_WARNING
                                Case 6
                                    ThisSeverity = SeverityTypes.SEVERITYTYPE_CLEAR
                            End Select
                            AlertByNotification(NotifString, EventStr, eventreturn, ThisSeverity)
                        Next
                    End If

                End If

            End If

            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue(Alert)
            End If

            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SendSystemThresHoldAlert ", ex.Message)
            Return False
        Finally
            Alert = Nothing
            EventStr = Nothing
        End Try

    End Function

    Public Sub SendAlertStarted()

    End Sub

    Public Sub SendAlertEnded()

    End Sub

    Public Sub SendWarningStarted()

    End Sub

    Public Sub SendWarningEnded()

    End Sub

    Public Sub ChangeAlertToWarning()

    End Sub

#End Region

#Region "Process Monitoring"
    ''' <summary>
    ''' Queues a single informational event saying that process monitoring has begun for the process
    ''' named by the monitor's OID. It creates no alert and no mapping, and returns False if
    ''' building or queueing throws.
    ''' </summary>
    Public Function SendProcessMonitoringStarted(ByVal EventType As String, Monitor As SNMPMonitorConfiguration, data As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings) As Boolean
        Try

            Dim EventStr As String = ""
            ' Each process record sets CreateEvent only, so it is stored as an event without
            ' opening or updating any alert.
            Dim [Event] As New DbQueueData
            [Event].Device = INET_NTOA(Monitor.Device)
            [Event].EventTag = EventType
            [Event].EventChildID = Monitor.MonitorID
            [Event].TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            ' Severity 5 is shared with SendProcessRunning. It is not one of the levels that the
            ' senders above map to a notification severity.
            [Event].Severity = 5
            [Event].Facility = 20
            EventStr = "Process monitoring started for : [" & Monitor.OID & "] on " & DeviceConfiguration.HostName
            [Event].EventMessage = CheckSQLStr(EventStr)

            ' This is the only process sender that takes the device type from the device settings;
            ' the others use the fixed "EVTELIN" tag.
            [Event].DeviceType = DeviceConfiguration.DeviceType

            'Get New AlertID
            [Event].EventID = getAlertGuid.ToString
            Dim eventID As String = [Event].EventID

            ' Every process record stands alone, with an event count of 1 and a new event id each
            ' time.
            [Event].EventCount = 1

            [Event].CreateEvent = True

            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue([Event])
            End If

            ' True means the record was built; it is also returned when ServerDBlog is Nothing and
            ' nothing was queued.
            Return True
        Catch ex As Exception
            ServerDBlog.SendErrorMessage("SendProcessMonitoringStarted ", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues an informational event saying that the monitored process is running on the device's
    ''' host. It uses the same fields as the other process senders, with severity 5.
    ''' </summary>
    Public Function SendProcessRunning(ByVal EventType As String, Monitor As SNMPMonitorConfiguration, data As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings) As Boolean
        Try

            Dim EventStr As String = ""
            Dim [Event] As New DbQueueData
            [Event].Device = INET_NTOA(Monitor.Device)
            [Event].EventTag = EventType
            [Event].EventChildID = Monitor.MonitorID
            [Event].TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].Severity = 5
            [Event].Facility = 20
            EventStr = "Process : [" & Monitor.OID & "] is up and running on " & DeviceConfiguration.HostName
            [Event].EventMessage = CheckSQLStr(EventStr)


            [Event].DeviceType = "EVTELIN"

            'Get New AlertID
            [Event].EventID = getAlertGuid.ToString
            Dim eventID As String = [Event].EventID

            [Event].EventCount = 1

            [Event].CreateEvent = True

            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue([Event])
            End If

            Return True
        Catch ex As Exception
            ' Errors from this and the remaining process senders go through
            ' ServerDBLogErrorHandler rather than ServerDBlog.SendErrorMessage.
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("SendProcessRunning", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues an event saying that the process is not running, at severity 4, the level the alert
    ''' senders map to SEVERITYTYPE_WARNING.
    ''' </summary>
    Public Function SendProcessNotRunning(ByVal EventType As String, Monitor As SNMPMonitorConfiguration, data As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings) As Boolean
        Try

            Dim EventStr As String = ""
            Dim [Event] As New DbQueueData
            [Event].Device = INET_NTOA(Monitor.Device)
            [Event].EventTag = EventType
            [Event].EventChildID = Monitor.MonitorID
            [Event].TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].Severity = 4
            [Event].Facility = 20
            EventStr = "Process : [" & Monitor.OID & "] is not running on " & DeviceConfiguration.HostName
            [Event].EventMessage = CheckSQLStr(EventStr)

            [Event].DeviceType = "EVTELIN"

            'Get New AlertID
            [Event].EventID = getAlertGuid.ToString
            Dim eventID As String = [Event].EventID

            [Event].EventCount = 1

            [Event].CreateEvent = True

            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue([Event])
            End If

            Return True
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("SendProcessNotRunning", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues an event saying that the process has started, at severity 6, the level the alert
    ''' senders map to SEVERITYTYPE_CLEAR.
    ''' </summary>
    Public Function SendProcessStarted(ByVal EventType As String, Monitor As SNMPMonitorConfiguration, data As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings) As Boolean
        Try

            Dim EventStr As String = ""
            Dim [Event] As New DbQueueData
            [Event].Device = INET_NTOA(Monitor.Device)
            [Event].EventTag = EventType
            [Event].EventChildID = Monitor.MonitorID
            [Event].TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].Severity = 6
            [Event].Facility = 20
            EventStr = "Process : [" & Monitor.OID & "] is Started on " & DeviceConfiguration.HostName
            [Event].EventMessage = CheckSQLStr(EventStr)

            [Event].DeviceType = "EVTELIN"

            'Get New AlertID
            [Event].EventID = getAlertGuid.ToString
            Dim eventID As String = [Event].EventID

            [Event].EventCount = 1

            [Event].CreateEvent = True

            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue([Event])
            End If

            Return True
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("SendProcessStarted", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues an event saying that the process was restarted, at severity 4, the same level used
    ''' for a process that is not running.
    ''' </summary>
    Public Function SendProcessReStarted(ByVal EventType As String, Monitor As SNMPMonitorConfiguration, data As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings) As Boolean
        Try

            Dim EventStr As String = ""
            Dim [Event] As New DbQueueData
            [Event].Device = INET_NTOA(Monitor.Device)
            [Event].EventTag = EventType
            [Event].EventChildID = Monitor.MonitorID
            [Event].TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].Severity = 4
            [Event].Facility = 20
            EventStr = "Process : [" & Monitor.OID & "] has been restarted on " & DeviceConfiguration.HostName
            [Event].EventMessage = CheckSQLStr(EventStr)


            [Event].DeviceType = "EVTELIN"

            'Get New AlertID
            [Event].EventID = getAlertGuid.ToString
            Dim eventID As String = [Event].EventID

            [Event].EventCount = 1

            [Event].CreateEvent = True

            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue([Event])
            End If

            Return True
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("SendProcessReStarted", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Queues an event saying that the process has stopped, at severity 1, the level the alert
    ''' senders map to SEVERITYTYPE_CRITICAL.
    ''' </summary>
    Public Function SendProcessStopped(ByVal EventType As String, Monitor As SNMPMonitorConfiguration, data As SNMP_Data, ByVal DeviceConfiguration As DeviceSettings) As Boolean
        Try

            Dim EventStr As String = ""
            Dim [Event] As New DbQueueData
            [Event].Device = INET_NTOA(Monitor.Device)
            [Event].EventTag = EventType
            [Event].EventChildID = Monitor.MonitorID
            [Event].TimeFirstEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].TimeLastEventUtcTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].UTCTime = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, Date.Now.Year)
            [Event].Severity = 1
            [Event].Facility = 20
            EventStr = "Process : [" & Monitor.OID & "] is Stopped on " & DeviceConfiguration.HostName
            [Event].EventMessage = CheckSQLStr(EventStr)

            [Event].DeviceType = "EVTELIN"

            'Get New AlertID
            [Event].EventID = getAlertGuid.ToString
            Dim eventID As String = [Event].EventID

            [Event].EventCount = 1

            [Event].CreateEvent = True

            If Not IsNothing(ServerDBlog) Then
                ServerDBlog.PutToDBQueue([Event])
            End If

            Return True
        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("SendProcessStopped", ex.Message)
            Return False
        End Try
    End Function
#End Region

End Module
