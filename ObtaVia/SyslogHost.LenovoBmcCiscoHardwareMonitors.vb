' Polls hardware health states over SNMP: temperature, voltage and CPU sensors on Lenovo BMCs, and
' power supplies and fans on Cisco devices. Each reading becomes a number and a display text.
' Every method follows the same path. It reads the value either directly through snmpClient or,
' when the device has a network agent ID, through a network agent helper. It then logs a monitor
' data row, updates or adds a health data bucket on the monitor configuration, runs the string
' threshold check if a matching event action exists, and persists the status. Each failure path
' logs a zero-value row, marks the monitor Down, persists that status and leaves early, so
' threshold checks run only after a usable reply. The methods share the class's snmpClient,
' IPAddress, DeviceConfiguration and LogMessageEventCollection.
Imports System.Net
Imports PelbeVel
Imports PelbeVel.mdGeneral
Imports Newtonsoft.Json
Partial Public Class SyslogHost

    ''' <summary>
    ''' Reads one Lenovo BMC temperature health word from snmpconf.OID and maps the known words to
    ''' numbers: nonRecoverable 0, critical 2, nonCritical 4, Normal 255 and Unknown 5. StatTime
    ''' stamps both the data row and the bucket.
    ''' </summary>
    Public Sub MonitorSNMPHW_Lenovo_BMC_Temp(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' MNumValue is a fresh local that starts at 0 on each call, so a reading the Select Case
        ' does not list is stored as 0.
        Dim MNumValue As Long
        Dim mText As String = ""
        Dim mAgentID As String = ""

        Try 'MonitorSNMPHW_Lenovo_BMC_Temp
            ' An empty or null agent ID selects the direct snmpClient read below. Any other value
            ' sends the request through the network agent with that ID, passing the same address,
            ' SNMP credential and OID.
            mAgentID = DeviceConfiguration.NetworkAgentID

            ' The snmpClient check comes before the path choice, so the network agent path is
            ' refused too while snmpClient is unset.
            If IsNothing(snmpClient) = False Then
                Dim snmpvalue As PelbeVel.SNMP_Data

                If String.IsNullOrEmpty(mAgentID) = True Then
                    snmpvalue = snmpClient.getSNMPHW_Lenovo_BMC_Temp(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpvalue = NetworkAgent_Lenovo_BMC.NetworkAgent_getSNMPHWLenovo_BMC_Temp(mAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If

                If IsNothing(snmpvalue) = True Then '1 if
                    ' A Nothing reply is logged with value 0.0 and empty text. The row gets 100 in
                    ' the position where the success path passes DataLoss, and 0 where it passes
                    ' ResponseTime.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                    snmpconf.Status = MonitorStatus.Down
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    ' Leaving here skips the threshold check and the final status write below,
                    ' because SNMP_UpdateMonitorStatus has already been called on this path.
                    Exit Sub
                Else
                    ' A null Value is not treated as a failure here, unlike in the voltage and CPU
                    ' methods. mText becomes empty and falls to Case Else, so the monitor still
                    ' ends Up with value 0 and empty text.
                    If IsNothing(snmpvalue.Value) = False Then
                        mText = snmpvalue.Value.ToString
                    Else
                        mText = ""
                    End If

                    ' Each raw device word is replaced by a display text. For example, "critical"
                    ' becomes 2 and "Critical". Any other word keeps its raw text and the number
                    ' 0, which is the same number nonRecoverable gets, so only the text tells them
                    ' apart.
                    Select Case mText
                        Case "nonRecoverable"
                            MNumValue = 0
                            mText = "Non Recoverable"
                        Case "critical"
                            MNumValue = 2
                            mText = "Critical"
                        Case "nonCritical"
                            MNumValue = 4
                            mText = "Non Critical"
                        Case "Normal"
                            MNumValue = 255
                            mText = "Normal"
                        Case "Unknown"
                            MNumValue = 5
                            mText = "Unknown"
                        Case Else

                    End Select
                    snmpconf.LastValue = MNumValue
                    snmpconf.LastTextValue = mText
                    ' The data row carries the mapped number and display text together with the
                    ' reply's own DataLoss and ResponseTime.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, MNumValue, mText, snmpvalue.DataLoss, snmpvalue.ResponseTime)


                    ' This inner Try swallows bucket errors, so a failure here never reaches the
                    ' outer Catch and the monitor is still set Up below.
                    Try
                        ' DataBucketKeyExist looks up the TEMPHEALTH key among
                        ' snmpconf.DataBuckets. A returned bucket is updated in place with the new
                        ' number, text and time. Nothing leads to adding a new bucket with fixed
                        ' key, description, monitor type and legend.
                        Dim mDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TEMPHEALTH")
                        If IsNothing(mDataBucket) = False Then
                            'we have a value update it
                            mDataBucket.Val = MNumValue
                            mDataBucket.TextVal = mText
                            mDataBucket.DateTimeUTC = StatTime
                        Else
                            'we need to add it
                            Dim mdb As New DataBucket
                            mdb.Key = "TEMPHEALTH"
                            mdb.Description = "Temperature Health"
                            mdb.MonType = MonitorType.SNMP_HW_Lenovo_BMC_Temp
                            mdb.Val = MNumValue
                            mdb.TextVal = mText
                            mdb.DateTimeUTC = StatTime
                            mdb.Legend = "Health State"
                            snmpconf.DataBuckets.Add(mdb)

                        End If



                    Catch ex As Exception

                    End Try

                    ' Up and OK are set before the threshold check. The threshold check returns a
                    ' configuration that replaces snmpconf, and that returned configuration is
                    ' what the final status write persists.
                    snmpconf.Status = MonitorStatus.Up
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = MNumValue
                    snmpconf.LastTextValue = mText

                End If 'end of if1
            Else
                ' Reached only when snmpClient is unset. It logs the same zero row as the Nothing
                ' reply case, but with the status text SNMP Agent Not available.
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                snmpconf.Status = MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""

                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim index As Integer = 0
            ' The action key is the prefix HWHTEMPMONITOR_ joined with the MonitorID. For example,
            ' MonitorID 42 gives HWHTEMPMONITOR_42. A negative index means no action is defined
            ' for this monitor.
            index = LogMessageEventCollection.Find("HWHTEMPMONITOR_" & snmpconf.MonitorID)

            If index >= 0 Then
                'Check Thresholds
                Dim action As New mLogMessageEventAction
                action = LogMessageEventCollection(index)
                ' The check receives the display text mText, not the raw word or the number.
                ' Actions for this monitor therefore see values such as Critical or Non Critical.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, mText, DeviceConfiguration, StatTime, action)
            Else
                'no work if there is no action defined
            End If

            ' This is the one status write on the success path. It covers both the Up state set
            ' above and whatever the threshold handler returned.
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception 'Try'MonitorSNMPHW_Lenovo_BMC_Temp
            ' Any exception from the read, the logging, the threshold check or the status write
            ' ends here. The message is raised through WriteToErrorLog and becomes the Down status
            ' text. A data row may already have been written before the exception.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHW_Lenovo_BMC_Temp ", ex.Message)
            snmpconf.Status = MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try 'MonitorSNMPHW_Lenovo_BMC_Temp
    End Sub

    ''' <summary>
    ''' Follows the same flow, state words and numbers as the temperature monitor, using the
    ''' VOLTAGEHEALTH bucket and the HWHVOLTAGEMONITOR_ action key. Unlike that monitor, it treats a
    ''' null or empty reply value as a failure.
    ''' </summary>
    Public Sub MonitorSNMPHW_Lenovo_BMC_Voltage(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim MNumValue As Long
        Dim mText As String = ""
        Dim mAgentID As String = ""

        Try 'MonitorSNMPHW_Lenovo_BMC_Voltage
            mAgentID = DeviceConfiguration.NetworkAgentID

            ' An unset snmpClient fails the monitor even when a network agent ID would route the
            ' read elsewhere, because this check comes first.
            If IsNothing(snmpClient) = False Then
                Dim snmpvalue As PelbeVel.SNMP_Data

                If String.IsNullOrEmpty(mAgentID) = True Then
                    snmpvalue = snmpClient.getSNMPHW_Lenovo_BMC_Voltage(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpvalue = NetworkAgent_Lenovo_BMC.NetworkAgent_getSNMPHWLenovo_BMC_Voltage(mAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If

                If IsNothing(snmpvalue) = True Then '1 if
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                    snmpconf.Status = MonitorStatus.Down
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                Else
                    ' String.IsNullOrEmpty rejects both Nothing and an empty value. Either one
                    ' goes to the SNMP Agent No Value branch instead of being stored as 0 with an
                    ' Up status.
                    If String.IsNullOrEmpty(snmpvalue.Value) = False Then
                        mText = snmpvalue.Value.ToString

                        ' For example, nonCritical becomes 4 and "Non Critical". An unlisted
                        ' non-empty word keeps its raw text with the number 0.
                        Select Case mText
                            Case "nonRecoverable"
                                MNumValue = 0
                                mText = "Non Recoverable"
                            Case "critical"
                                MNumValue = 2
                                mText = "Critical"
                            Case "nonCritical"
                                MNumValue = 4
                                mText = "Non Critical"
                            Case "Normal"
                                MNumValue = 255
                                mText = "Normal"
                            Case "Unknown"
                                MNumValue = 5
                                mText = "Unknown"
                            Case Else

                        End Select
                        snmpconf.LastValue = MNumValue
                        snmpconf.LastTextValue = mText
                        ' The mapped number and display text are logged with the reply's DataLoss
                        ' and ResponseTime.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, MNumValue, mText, snmpvalue.DataLoss, snmpvalue.ResponseTime)

                        ' Bucket errors are swallowed here so they cannot turn a good reading into
                        ' a Down status through the outer Catch.
                        Try
                            ' An existing VOLTAGEHEALTH bucket is updated in place. If none is
                            ' found, a new one is appended with the voltage monitor type.
                            Dim mDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "VOLTAGEHEALTH")
                            If IsNothing(mDataBucket) = False Then
                                'we have a value update it
                                mDataBucket.Val = MNumValue
                                mDataBucket.TextVal = mText
                                mDataBucket.DateTimeUTC = StatTime
                            Else
                                'we need to add it
                                Dim mdb As New DataBucket
                                mdb.Key = "VOLTAGEHEALTH"
                                mdb.Description = "Voltage Health"
                                mdb.MonType = MonitorType.SNMP_HW_Lenovo_BMC_Voltage
                                mdb.Val = MNumValue
                                mdb.TextVal = mText
                                mdb.DateTimeUTC = StatTime
                                mdb.Legend = "Health State"
                                snmpconf.DataBuckets.Add(mdb)

                            End If

                        Catch ex As Exception

                        End Try

                        snmpconf.Status = MonitorStatus.Up
                        snmpconf.StatusText = "OK"
                        snmpconf.LastValue = MNumValue
                        snmpconf.LastTextValue = mText

                    Else
                        ' A reply object without a value still logs the zero row and persists
                        ' Down, then exits before the threshold check.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                        snmpconf.Status = MonitorStatus.Down
                        snmpconf.StatusText = "SNMP Agent No Value"
                        snmpconf.LastTextValue = ""
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub

                    End If


                End If 'end of if1
            Else
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                snmpconf.Status = MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim index As Integer = 0
            ' The key is HWHVOLTAGEMONITOR_ followed by the MonitorID. The threshold check runs
            ' only when a matching action is found.
            index = LogMessageEventCollection.Find("HWHVOLTAGEMONITOR_" & snmpconf.MonitorID)

            If index >= 0 Then
                'Check Thresholds
                Dim action As New mLogMessageEventAction
                action = LogMessageEventCollection(index)
                ' The threshold handler compares the display text, such as Critical, and its
                ' returned configuration is what gets persisted below.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, mText, DeviceConfiguration, StatTime, action)
            Else
                'no work if there is no action defined
            End If

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception 'Try'MonitorSNMPHW_Lenovo_BMC_Voltage
            ' Exceptions are logged and the monitor is persisted Down with the exception message
            ' as its status text.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHW_Lenovo_BMC_Voltage ", ex.Message)
            snmpconf.Status = MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try 'MonitorSNMPHW_Lenovo_BMC_Voltage
    End Sub

    ''' <summary>
    ''' Follows the same flow as the voltage monitor, including the rejection of null or empty
    ''' values. It uses the CPUHEALTH bucket, the SNMP_HW_Lenovo_CPU monitor type and the
    ''' HWHCPUMONITOR_ action key.
    ''' </summary>
    Public Sub MonitorSNMPHW_Lenovo_BMC_CPU(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim MNumValue As Long
        Dim mText As String = ""
        Dim mAgentID As String = ""

        Try 'MonitorSNMPHW_Lenovo_BMC_CPU
            ' An empty agent ID means the direct snmpClient read; otherwise the network agent with
            ' this ID performs the read.
            mAgentID = DeviceConfiguration.NetworkAgentID

            If IsNothing(snmpClient) = False Then
                Dim snmpvalue As PelbeVel.SNMP_Data

                If String.IsNullOrEmpty(mAgentID) = True Then
                    snmpvalue = snmpClient.getSNMPHW_Lenovo_BMC_CPU(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpvalue = NetworkAgent_Lenovo_BMC.NetworkAgent_getSNMPHWLenovo_BMC_CPU(mAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If

                ' A Nothing reply logs the zero row, persists Down with No SNMP Data available and
                ' exits.
                If IsNothing(snmpvalue) = True Then '1 if
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                    snmpconf.Status = MonitorStatus.Down
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                Else

                    ' An empty or missing value is a failure here, handled in the Else branch
                    ' further down.
                    If String.IsNullOrEmpty(snmpvalue.Value) = False Then
                        mText = snmpvalue.Value.ToString

                        ' For example, "Normal" maps to 255 and "Normal", and "Unknown" maps to 5.
                        ' Any other word keeps its raw text and the number 0.
                        Select Case mText
                            Case "nonRecoverable"
                                MNumValue = 0
                                mText = "Non Recoverable"
                            Case "critical"
                                MNumValue = 2
                                mText = "Critical"
                            Case "nonCritical"
                                MNumValue = 4
                                mText = "Non Critical"
                            Case "Normal"
                                MNumValue = 255
                                mText = "Normal"
                            Case "Unknown"
                                MNumValue = 5
                                mText = "Unknown"
                            Case Else

                        End Select
                        snmpconf.LastValue = MNumValue
                        snmpconf.LastTextValue = mText
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, MNumValue, mText, snmpvalue.DataLoss, snmpvalue.ResponseTime)

                        ' Errors while maintaining the bucket are ignored so the Up status below
                        ' is still applied.
                        Try
                            ' The CPUHEALTH bucket is updated if found. Otherwise a new bucket is
                            ' added carrying the number, text and StatTime.
                            Dim mDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "CPUHEALTH")
                            If IsNothing(mDataBucket) = False Then
                                'we have a value update it
                                mDataBucket.Val = MNumValue
                                mDataBucket.TextVal = mText
                                mDataBucket.DateTimeUTC = StatTime
                            Else
                                'we need to add it
                                Dim mdb As New DataBucket
                                mdb.Key = "CPUHEALTH"
                                mdb.Description = "CPU Health"
                                mdb.MonType = MonitorType.SNMP_HW_Lenovo_CPU
                                mdb.Val = MNumValue
                                mdb.TextVal = mText
                                mdb.DateTimeUTC = StatTime
                                mdb.Legend = "Health State"
                                snmpconf.DataBuckets.Add(mdb)

                            End If

                        Catch ex As Exception

                        End Try

                        snmpconf.Status = MonitorStatus.Up
                        snmpconf.StatusText = "OK"
                        snmpconf.LastValue = MNumValue
                        snmpconf.LastTextValue = mText

                    Else
                        ' The zero row and the Down status are persisted before leaving, so the
                        ' final status write below is not reached.
                        mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                        snmpconf.Status = MonitorStatus.Down
                        snmpconf.StatusText = "SNMP Agent No Value"
                        snmpconf.LastTextValue = ""
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub

                    End If

                End If 'end of if1
            Else
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                snmpconf.Status = MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim index As Integer = 0
            ' The key is HWHCPUMONITOR_ joined with the MonitorID. For example, MonitorID 7 gives
            ' HWHCPUMONITOR_7.
            index = LogMessageEventCollection.Find("HWHCPUMONITOR_" & snmpconf.MonitorID)

            If index >= 0 Then
                'Check Thresholds
                Dim action As New mLogMessageEventAction
                action = LogMessageEventCollection(index)
                ' Thresholds are checked against the display text, and snmpconf is replaced by the
                ' handler's result.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, mText, DeviceConfiguration, StatTime, action)
            Else
                'no work if there is no action defined
            End If

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception 'Try'MonitorSNMPHW_Lenovo_BMC_CPU
            ' Any exception leaves the monitor Down with the exception message, after raising
            ' WriteToErrorLog.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHW_Lenovo_BMC_CPU ", ex.Message)
            snmpconf.Status = MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try 'MonitorSNMPHW_Lenovo_BMC_CPU
    End Sub
    ''' <summary>
    ''' Reads a numeric power supply health state and stores the device's number unchanged, choosing
    ''' only the display text from it. Results go into the PSUHEALTH bucket, and the action key is
    ''' HWHPSUMONITOR_ followed by the MonitorID.
    ''' </summary>
    Public Sub MonitorSNMPHWH_Cisco_PSU(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim MNumValue As Long
        Dim mText As String = ""
        Dim mAgentID As String = ""

        Try 'MonitorSNMPHWH_Cisco_PSU
            mAgentID = DeviceConfiguration.NetworkAgentID

            If IsNothing(snmpClient) = False Then
                Dim snmpvalue As PelbeVel.SNMP_Data

                If String.IsNullOrEmpty(mAgentID) = True Then
                    ' The direct read and the network agent read return the same reply type, and
                    ' both are handled identically below.
                    snmpvalue = snmpClient.getSNMPHWH_Cisco_PSU_HealthState(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpvalue = NetworkAgent_HWInventory_Cisco.NetworkAgent_getSNMPHWHCisco_PSU_HealthState(mAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If

                If IsNothing(snmpvalue) = False Then
                    ' CLng converts the reply value to a number. A value it cannot convert throws,
                    ' which ends in the outer Catch with the monitor Down and the exception
                    ' message as status text.
                    MNumValue = CLng(snmpvalue.Value)

                    ' Subtracting 1 lets the cases start at 0 while the device's states start at
                    ' 1. Raw 1 gives case 0, Normal; raw 3 gives case 2, Critical; raw 6 gives
                    ' case 5, Not Functioning. Any other number leaves mText empty while MNumValue
                    ' keeps the raw number.
                    Select Case MNumValue - 1
                        Case 0
                            mText = "Normal"
                        Case 1
                            mText = "Warning"
                        Case 2
                            mText = "Critical"
                        Case 3
                            mText = "Shutdown"
                        Case 4
                            mText = "Not Present"
                        Case 5
                            mText = "Not Functioning"

                        Case Else

                    End Select


                    ' Unlike the Lenovo methods, the stored number is the device's raw value, for
                    ' example 3 for Critical, not a remapped code.
                    snmpconf.LastValue = MNumValue
                    snmpconf.LastTextValue = mText
                    ' The raw number and its text are logged with the reply's DataLoss and
                    ' ResponseTime.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, MNumValue, mText, snmpvalue.DataLoss, snmpvalue.ResponseTime)

                    ' Bucket errors are swallowed so the monitor is still set Up for a good
                    ' reading.
                    Try
                        ' An existing PSUHEALTH bucket is updated in place. Otherwise a new Power
                        ' Supply Health bucket is added with the Cisco power supply monitor type.
                        Dim mDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "PSUHEALTH")
                        If IsNothing(mDataBucket) = False Then
                            'we have a value update it
                            mDataBucket.Val = MNumValue
                            mDataBucket.TextVal = mText
                            mDataBucket.DateTimeUTC = StatTime
                        Else
                            'we need to add it
                            Dim mdb As New DataBucket
                            mdb.Key = "PSUHEALTH"
                            mdb.Description = "Power Supply Health"
                            mdb.MonType = MonitorType.SNMP_HW_Cisco_PSU
                            mdb.Val = MNumValue
                            mdb.TextVal = mText
                            mdb.DateTimeUTC = StatTime
                            mdb.Legend = "Health State"
                            snmpconf.DataBuckets.Add(mdb)

                        End If

                    Catch ex As Exception

                    End Try

                    ' Up is set before the threshold check, whose returned configuration is what
                    ' the final write persists.
                    snmpconf.Status = MonitorStatus.Up
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = MNumValue
                    snmpconf.LastTextValue = mText

                Else

                    ' A Nothing reply is reported with the same "SNMP Agent Not available" text as
                    ' an unset snmpClient, so the two cases look alike in the status.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                    snmpconf.Status = MonitorStatus.Down
                    snmpconf.StatusText = "SNMP Agent Not available"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub

                End If

            Else
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                snmpconf.Status = MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""

                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim index As Integer = 0
            ' The key is HWHPSUMONITOR_ joined with the MonitorID. With no match, the status from
            ' above is persisted unchanged.
            index = LogMessageEventCollection.Find("HWHPSUMONITOR_" & snmpconf.MonitorID)

            If index >= 0 Then
                'Check Thresholds
                Dim action As New mLogMessageEventAction
                action = LogMessageEventCollection(index)
                ' Thresholds are matched against texts such as Shutdown or Not Present. For an
                ' unmapped number, the text passed is empty.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, mText, DeviceConfiguration, StatTime, action)
            Else
                'no work if there is no action defined
            End If

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception 'Try'MonitorSNMPHWH_Cisco_PSU
            ' Any exception, including a failed number conversion, is raised to the error log and
            ' persisted as Down with its message.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_Cisco_PSU ", ex.Message)
            snmpconf.Status = MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try 'MonitorSNMPHWH_Cisco_PSU
    End Sub
    ''' <summary>
    ''' Reads a numeric fan health state and labels it. It follows the same flow as the power supply
    ''' monitor, storing the raw number, with a FANHEALTH bucket and the HWHFANMONITOR_ action key.
    ''' </summary>
    Public Sub MonitorSNMPHWH_Cisco_FAN(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim MNumValue As Long
        Dim mText As String = ""
        Dim mAgentID As String = ""

        Try 'MonitorSNMPHWH_Cisco_FAN
            mAgentID = DeviceConfiguration.NetworkAgentID

            If IsNothing(snmpClient) = False Then
                Dim snmpvalue As PelbeVel.SNMP_Data

                If String.IsNullOrEmpty(mAgentID) = True Then
                    ' The direct path and the network agent path call differently named readers,
                    ' and their results are handled the same way below.
                    snmpvalue = snmpClient.getSNMPHWH_Dell_iDrac_FAN(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpvalue = NetworkAgent_HWInventory_Cisco.NetworkAgent_getSNMPHWHCisco_FAN_HealthState(mAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If

                If IsNothing(snmpvalue) = False Then
                    ' A value that CLng cannot convert throws into the outer Catch, leaving the
                    ' monitor Down.
                    MNumValue = CLng(snmpvalue.Value)

                    ' As in the power supply monitor, the raw value minus 1 selects the case. Raw
                    ' 1 gives Other, raw 3 gives Ok and raw 5 gives Critical. Values outside 1 to
                    ' 6 keep the raw number with empty text.
                    Select Case MNumValue - 1
                        Case 0
                            mText = "Other"
                        Case 1
                            mText = "Unknown"
                        Case 2
                            mText = "Ok"
                        Case 3
                            mText = "Non Critical"
                        Case 4
                            mText = "Critical"
                        Case 5
                            mText = "Non Receveable"

                        Case Else

                    End Select


                    snmpconf.LastValue = MNumValue
                    snmpconf.LastTextValue = mText
                    ' The raw fan number and its label are logged with the reply's DataLoss and
                    ' ResponseTime.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, MNumValue, mText, snmpvalue.DataLoss, snmpvalue.ResponseTime)

                    ' Errors while updating or adding the bucket are ignored so the Up status is
                    ' still set.
                    Try
                        ' An existing FANHEALTH bucket is updated in place. Otherwise a new FAN
                        ' Health bucket with the CISCO_FAN monitor type is appended.
                        Dim mDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FANHEALTH")
                        If IsNothing(mDataBucket) = False Then
                            'we have a value update it
                            mDataBucket.Val = MNumValue
                            mDataBucket.TextVal = mText
                            mDataBucket.DateTimeUTC = StatTime
                        Else
                            'we need to add it
                            Dim mdb As New DataBucket
                            mdb.Key = "FANHEALTH"
                            mdb.Description = "FAN Health"
                            mdb.MonType = MonitorType.CISCO_FAN
                            mdb.Val = MNumValue
                            mdb.TextVal = mText
                            mdb.DateTimeUTC = StatTime
                            mdb.Legend = "Health State"
                            snmpconf.DataBuckets.Add(mdb)

                        End If

                    Catch ex As Exception

                    End Try

                    snmpconf.Status = MonitorStatus.Up
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = MNumValue
                    snmpconf.LastTextValue = mText

                Else
                    ' A Nothing reply gets its own status text here, No Value return from device,
                    ' so it is distinguishable from an unset snmpClient.
                    mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                    snmpconf.Status = MonitorStatus.Down
                    snmpconf.StatusText = "No Value return from device"
                    snmpconf.LastTextValue = ""
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub

                End If

            Else
                mdDefaults.ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0.0, "", 100, 0)
                snmpconf.Status = MonitorStatus.Down
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim index As Integer = 0
            ' The key is HWHFANMONITOR_ joined with the MonitorID. A negative index skips the
            ' threshold check.
            index = LogMessageEventCollection.Find("HWHFANMONITOR_" & snmpconf.MonitorID)

            If index >= 0 Then
                'Check Thresholds
                Dim action As New mLogMessageEventAction
                action = LogMessageEventCollection(index)
                ' The handler compares the label, such as Ok or Critical, and its returned
                ' configuration replaces snmpconf before the final write.
                snmpconf = mdThresholdHandler.checkStringBasedMonitorThreshold(snmpconf, mText, DeviceConfiguration, StatTime, action)
            Else
                'no work if there is no action defined
            End If

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception 'Try'MonitorSNMPHWH_Cisco_FAN
            ' Exceptions are logged and the monitor is persisted Down with the exception message
            ' as its status text.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_Cisco_FAN ", ex.Message)
            snmpconf.Status = MonitorStatus.Down
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        End Try 'MonitorSNMPHWH_Cisco_FAN
    End Sub

End Class
