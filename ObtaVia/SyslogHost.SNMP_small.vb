' Polls five hardware-health readings over SNMP (voltage, memory, disk, power supply and fan),
' each in its own method on the shared SyslogHost instance, and stores the results. Every method
' fetches one status word, either directly through snmpClient or through a network agent helper
' when DeviceConfiguration.NetworkAgentID is set. It then maps the word to a numeric code and a
' display text. A reading is written as a data row with ServerDBlog.SNMP_AddMonitorData and
' mirrored into a keyed DataBucket on the monitor. When a matching log-message event action
' exists, the reading is also passed to checkStringBasedMonitorThreshold. Each exit path ends by
' saving the mutated SNMPMonitorConfiguration with ServerDBlog.SNMP_UpdateMonitorStatus, so the
' stored status reflects the last poll.
Imports System.Management.Automation.Runspaces
Imports System.Management.Automation
Imports NSslackClient
Imports FGAlerter
Imports System.Net
Imports System.Security.Authentication
Imports NSSWRemoteFileGenerel
Imports PelbeVel
Imports PelbeVel.mChangeEvent
Imports FGSchedule
Imports PelbeVel.mdSyslogFunctions
Partial Public Class SyslogHost

    ''' <summary>
    ''' Reads the voltage health word for one monitor; StatTime is the sample timestamp reused for
    ''' the data row and the bucket's DateTimeUTC. Unlike the other methods here, it also maps
    ''' "Unknown" to code 5, so the codes it can store are 0, 2, 4, 5 or 255.
    ''' </summary>
    Public Sub MonitorSNMPHWH_IBM_IMM_Voltage(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        ' Declared without an initializer, so it holds 0 for the whole call unless a Case assigns
        ' it; an unrecognized status word is therefore stored with code 0 next to its raw text.
        Dim aValue As Long
        ' Starts empty and ends up holding the display text, which is what the threshold check
        ' later receives.
        Dim aTextValue As String = ""
        Dim aAgentID As String = ""
        Try
            ' An empty or Nothing agent ID selects the direct snmpClient query; any other value
            ' sends the same IP address, SNMP credential and OID through the network agent
            ' instead.
            aAgentID = DeviceConfiguration.NetworkAgentID
            Dim sdata As SNMP_Data
            ' Both routes sit behind this check, so with no snmpClient the monitor is marked
            ' unavailable even when an agent ID is configured.
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(aAgentID) Then
                    sdata = snmpClient.getSNMPHWH_IBM_IMM_Voltage(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    sdata = NetworkAgent_IBM_IMM.NetworkAgent_getSNMPHWHIBM_IMM_Voltage(aAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                ' A Nothing result means neither route returned anything; it is recorded as a
                ' failed poll rather than raised.
                If IsNothing(sdata) Then
                    ' Failure rows use value 0, empty text, data loss 100 and response time 0, the
                    ' same placeholder every failure path in this file writes.
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    ' The status must be saved here because Exit Sub skips the save at the end of
                    ' the Try block.
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
                ' IsNullOrEmpty rejects both Nothing and an empty string, so an empty reply takes
                ' the "SNMP Agent No Value" branch instead of being mapped.
                If Not String.IsNullOrEmpty(sdata.Value) Then

                    aTextValue = sdata.Value.ToString
                    ' Maps the agent's status word to a code and display text; for example,
                    ' "critical" becomes 2 with text "Critical" and "Normal" becomes 255. The
                    ' mapped text is what gets stored and compared later.
                    Select Case aTextValue
                        Case "nonRecoverable"
                            aValue = 0
                            aTextValue = "Non Recoverable"
                        Case "critical"
                            aValue = 2
                            aTextValue = "Critical"
                        Case "nonCritical"
                            aValue = 4
                            aTextValue = "Non Critical"
                        Case "Normal"
                            aValue = 255
                            aTextValue = "Normal"
                        Case "Unknown"
                            aValue = 5
                            aTextValue = "Unknown"
                        ' Any other word falls through untouched, keeping its raw text with code
                        ' 0.
                        Case Else
                    End Select

                    snmpconf.LastValue = aValue
                    snmpconf.LastTextValue = aTextValue
                    ' Success rows carry the DataLoss and ResponseTime reported with the reading
                    ' instead of the failure placeholders.
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, aValue, aTextValue, sdata.DataLoss, sdata.ResponseTime)
                    ' Bucket errors are swallowed so that a problem with DataBuckets cannot stop
                    ' the status from being set to OK and saved.
                    Try
                        ' Each monitor keeps one bucket per key. An existing bucket has Val,
                        ' TextVal and DateTimeUTC refreshed.
                        Dim existingBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "VOLTAGEHEALTH")
                        If Not IsNothing(existingBucket) Then
                            existingBucket.Val = aValue
                            existingBucket.TextVal = aTextValue
                            existingBucket.DateTimeUTC = StatTime
                        Else
                            ' A first reading creates the bucket with its fixed key, description,
                            ' monitor type and legend, so later polls only update it.
                            Dim DB As New DataBucket
                            DB.Key = "VOLTAGEHEALTH"
                            DB.Description = "Voltage Health"
                            DB.MonType = MonitorType.monHWH_IBM_IMM_Voltage
                            DB.Val = aValue
                            DB.TextVal = aTextValue
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "Health State"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try
                    ' OK is set before the threshold check; that check receives this configuration
                    ' and its return value is what gets saved, so anything it changes takes
                    ' precedence over these values.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = aValue
                    snmpconf.LastTextValue = aTextValue
                Else
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "SNMP Agent No Value"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
            Else
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim aindex As Integer = 0
            ' The event action is looked up by key prefix plus MonitorID; for example, MonitorID
            ' 42 gives "HWHVOLTAGEMONITOR_42". A negative index means no action is defined and the
            ' threshold check is skipped.
            aindex = LogMessageEventCollection.Find("HWHVOLTAGEMONITOR_" & snmpconf.MonitorID)
            If aindex >= 0 Then
                Dim mLogAction As New mLogMessageEventAction
                mLogAction = LogMessageEventCollection(aindex)
                ' The display text such as "Non Critical" is evaluated, not the raw word or the
                ' numeric code, and the returned configuration replaces snmpconf before it is
                ' saved.
                snmpconf = checkStringBasedMonitorThreshold(snmpconf, aTextValue, DeviceConfiguration, StatTime, mLogAction)
            Else

            End If
            ' Single save point for the success path, reached with or without a threshold check.
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Any exception lands here, including one from a database call after the data row was
            ' already written. The monitor is marked failed with the exception message as its
            ' status text; if the save below also throws, that exception leaves this method.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWH_IBM_IMM_Voltage ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try


    End Sub

    ''' <summary>
    ''' Reads the memory health word along the same path as the voltage monitor, using bucket key
    ''' "MEMHEALTH". It maps no "Unknown" word, and when no value comes back the status text is
    ''' taken from sdata.StatusText rather than a fixed message.
    ''' </summary>
    Public Sub MonitorSNMPHW_Lenovo_BMC_Mem(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Dim aValue As Long
        Dim aTextValue As String = ""
        Dim aAgentID As String = ""
        Try
            aAgentID = DeviceConfiguration.NetworkAgentID
            Dim sdata As SNMP_Data
            ' With no snmpClient neither route is tried, whatever the agent ID holds.
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(aAgentID) Then
                    sdata = snmpClient.getSNMPHW_Lenovo_BMC_Mem(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    sdata = NetworkAgent_Lenovo_BMC.NetworkAgent_getSNMPHWLenovo_BMC_Mem(aAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                If IsNothing(sdata) Then
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
                ' Only Nothing is rejected here, so an empty string passes, matches no Case and is
                ' stored as empty text with code 0.
                If Not IsNothing(sdata.Value) Then
                    aTextValue = sdata.Value.ToString
                    ' The word "Unknown" is not listed, so it is kept as raw text with code 0.
                    Select Case aTextValue
                        Case "nonRecoverable"
                            aValue = 0
                            aTextValue = "Non Recoverable"
                        Case "critical"
                            aValue = 2
                            aTextValue = "Critical"
                        Case "nonCritical"
                            aValue = 4
                            aTextValue = "Non Critical"
                        Case "Normal"
                            aValue = 255
                            aTextValue = "Normal"
                        Case Else
                    End Select
                    snmpconf.LastValue = aValue
                    snmpconf.LastTextValue = aTextValue
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, aValue, aTextValue, sdata.DataLoss, sdata.ResponseTime)
                    Try
                        Dim existingBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "MEMHEALTH")
                        If Not IsNothing(existingBucket) Then
                            existingBucket.Val = aValue
                            existingBucket.TextVal = aTextValue
                            existingBucket.DateTimeUTC = StatTime
                        Else
                            Dim DB As New DataBucket
                            DB.Key = "MEMHEALTH"
                            DB.Description = "Memory Health"
                            DB.MonType = MonitorType.monHWH_Lenovo_BMC_MEM
                            DB.Val = aValue
                            DB.TextVal = aTextValue
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "Health State"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try
                    ' Status becomes OK only after the row is written and the bucket refreshed.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = aValue
                    snmpconf.LastTextValue = aTextValue
                Else
                    aTextValue = ""
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    ' The reason reported with the reply becomes the status text, so the message
                    ' depends on what the SNMP layer put there.
                    snmpconf.StatusText = sdata.StatusText
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
            Else
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim aindex As Integer = 0
            ' Action key is "HWHMEMMONITOR_" plus MonitorID; only monitors with such an action get
            ' the string threshold check.
            aindex = LogMessageEventCollection.Find("HWHMEMMONITOR_" & snmpconf.MonitorID)
            If aindex >= 0 Then
                Dim mLogAction As New mLogMessageEventAction
                mLogAction = LogMessageEventCollection(aindex)
                snmpconf = checkStringBasedMonitorThreshold(snmpconf, aTextValue, DeviceConfiguration, StatTime, mLogAction)
            Else

            End If
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Errors are logged through the WriteToErrorLog event, and the monitor is saved as
            ' failed with the exception message.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWLenovo_BMC_Mem ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try


    End Sub

    ''' <summary>
    ''' Reads the disk health word using bucket key "DISKHEALTH". Unlike the memory and fan
    ''' monitors, it first checks the sdata.Status flag, so a reply flagged as failed is reported
    ''' with its own StatusText even if it carries a value.
    ''' </summary>
    Public Sub MonitorSNMPHW_Lenovo_BMC_Disk(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Dim aValue As Long
        Dim aTextValue As String = ""
        Dim aAgentID As String = ""
        Try
            aAgentID = DeviceConfiguration.NetworkAgentID
            Dim sdata As SNMP_Data
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(aAgentID) Then
                    sdata = snmpClient.getSNMPHW_Lenovo_BMC_Disk(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    sdata = NetworkAgent_Lenovo_BMC.NetworkAgent_getSNMPHWLenovo_BMC_Disk(aAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                If IsNothing(sdata) Then
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
                ' A False flag skips mapping entirely and goes to the failure branch that copies
                ' sdata.StatusText.
                If sdata.Status = True Then
                    ' With a True flag but a Nothing value, the monitor is reported as having no
                    ' data, using the same message as a Nothing reply.
                    If Not IsNothing(sdata.Value) Then
                        aTextValue = sdata.Value.ToString
                    Else
                        ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                        snmpconf.Status = 0
                        snmpconf.StatusText = "No SNMP Data available"
                        snmpconf.LastTextValue = ""
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub
                    End If
                    ' Same mapping table as the memory monitor; at this point aTextValue still
                    ' holds the raw word.
                    Select Case aTextValue
                        Case "nonRecoverable"
                            aValue = 0
                            aTextValue = "Non Recoverable"
                        Case "critical"
                            aValue = 2
                            aTextValue = "Critical"
                        Case "nonCritical"
                            aValue = 4
                            aTextValue = "Non Critical"
                        Case "Normal"
                            aValue = 255
                            aTextValue = "Normal"
                        Case Else
                    End Select
                    snmpconf.LastValue = aValue
                    snmpconf.LastTextValue = aTextValue
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, aValue, aTextValue, sdata.DataLoss, sdata.ResponseTime)
                    Try
                        Dim existingBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "DISKHEALTH")
                        If Not IsNothing(existingBucket) Then
                            existingBucket.Val = aValue
                            existingBucket.TextVal = aTextValue
                            existingBucket.DateTimeUTC = StatTime
                        Else
                            Dim DB As New DataBucket
                            DB.Key = "DISKHEALTH"
                            DB.Description = "Disk Health"
                            DB.MonType = MonitorType.monHWH_Lenovo_BMC_DISK
                            DB.Val = aValue
                            DB.TextVal = aTextValue
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "Health State"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try
                    ' OK is set only after the data row and bucket reflect the mapped reading.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = aValue
                    snmpconf.LastTextValue = aTextValue
                Else
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = sdata.StatusText
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
            Else
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim aindex As Integer = 0
            ' Action key is "HWHDISKMONITOR_" plus MonitorID.
            aindex = LogMessageEventCollection.Find("HWHDISKMONITOR_" & snmpconf.MonitorID)
            If aindex >= 0 Then
                Dim mLogAction As New mLogMessageEventAction
                mLogAction = LogMessageEventCollection(aindex)
                snmpconf = checkStringBasedMonitorThreshold(snmpconf, aTextValue, DeviceConfiguration, StatTime, mLogAction)
            Else

            End If
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWHIBM_IMM_Disk ", ex.Message)
            ' The monitor is saved as failed with the exception message, so the status text shows
            ' the last error.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try


    End Sub

    ''' <summary>
    ''' Reads the power supply health word using bucket key "PSUHEALTH". Its checks are nested the
    ''' other way round from the other monitors. A Nothing reply is reported as "SNMP Agent Not
    ''' available", and a reply without a value puts its message in LastTextValue while StatusText
    ''' is left empty.
    ''' </summary>
    Public Sub MonitorSNMPHW_Lenovo_BMC_PSU(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Dim aValue As Long
        Dim aTextValue As String = ""
        Dim aAgentID As String = ""
        Try
            aAgentID = DeviceConfiguration.NetworkAgentID
            Dim sdata As SNMP_Data
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(aAgentID) Then
                    sdata = snmpClient.getSNMPHW_Lenovo_BMC_PSU(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    sdata = NetworkAgent_Lenovo_BMC.NetworkAgent_getSNMPHWLenovo_BMC_PSU(aAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                ' Mapping happens inside this check, and the storing code below runs only after
                ' both inner checks have passed.
                If Not IsNothing(sdata) Then
                    If Not IsNothing(sdata.Value) Then
                        aTextValue = sdata.Value.ToString
                        Select Case aTextValue
                            Case "nonRecoverable"
                                aValue = 0
                                aTextValue = "Non Recoverable"
                            Case "critical"
                                aValue = 2
                                aTextValue = "Critical"
                            Case "nonCritical"
                                aValue = 4
                                aTextValue = "Non Critical"
                            Case "Normal"
                                aValue = 255
                                aTextValue = "Normal"
                            Case Else
                        End Select
                    Else
                        ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                        ' For a reply with no value, the explanation goes into LastTextValue and
                        ' StatusText is cleared, the reverse of the other failure paths.
                        snmpconf.LastValue = "0"
                        snmpconf.LastTextValue = "No SNMP Value Received"
                        snmpconf.Status = 0
                        snmpconf.StatusText = ""
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub
                    End If
                Else
                    ' A Nothing reply reuses the message for a missing snmpClient, so the two
                    ' cases look the same in the saved status.
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "SNMP Agent Not available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
                ' Reached only with a mapped reading; the row, bucket and OK status follow the
                ' same order as in the other monitors.
                snmpconf.LastValue = aValue
                snmpconf.LastTextValue = aTextValue
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, aValue, aTextValue, sdata.DataLoss, sdata.ResponseTime)
                ' As in the other monitors, bucket errors are ignored so the OK status is still
                ' set.
                Try
                    Dim existingBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "PSUHEALTH")
                    If Not IsNothing(existingBucket) Then
                        existingBucket.Val = aValue
                        existingBucket.TextVal = aTextValue
                        existingBucket.DateTimeUTC = StatTime
                    Else
                        Dim DB As New DataBucket
                        DB.Key = "PSUHEALTH"
                        DB.Description = "Power Supply Health"
                        DB.MonType = MonitorType.monHWH_Lenovo_BMC_PSU
                        DB.Val = aValue
                        DB.TextVal = aTextValue
                        DB.DateTimeUTC = StatTime
                        DB.Legend = "Health State"
                        snmpconf.DataBuckets.Add(DB)
                    End If
                Catch ex As Exception

                End Try
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = aValue
                snmpconf.LastTextValue = aTextValue
            Else
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim aindex As Integer = 0
            ' Action key is "HWHPSUMONITOR_" plus MonitorID; for example, MonitorID 7 gives
            ' "HWHPSUMONITOR_7".
            aindex = LogMessageEventCollection.Find("HWHPSUMONITOR_" & snmpconf.MonitorID)
            If aindex >= 0 Then
                Dim mLogAction As New mLogMessageEventAction
                mLogAction = LogMessageEventCollection(aindex)
                snmpconf = checkStringBasedMonitorThreshold(snmpconf, aTextValue, DeviceConfiguration, StatTime, mLogAction)
            Else

            End If
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHW_Lenovo_BMC_PSU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try


    End Sub

    ''' <summary>
    ''' Reads the fan health word using bucket key "FANHEALTH", rejecting empty as well as Nothing
    ''' values like the voltage monitor.
    ''' </summary>
    Public Sub MonitorSNMPHW_Lenovo_BMC_FAN(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Dim aValue As Long
        Dim aTextValue As String = ""
        Dim aAgentID As String = ""
        Try
            aAgentID = DeviceConfiguration.NetworkAgentID
            Dim sdata As SNMP_Data
            If Not IsNothing(snmpClient) Then
                If String.IsNullOrEmpty(aAgentID) Then
                    sdata = snmpClient.getSNMPHW_Lenovo_BMC_Fan(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    sdata = NetworkAgent_Lenovo_BMC.NetworkAgent_getSNMPHWLenovo_BMC_FAN(aAgentID, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
                If IsNothing(sdata) Then
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "No SNMP Data available"
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
                ' IsNullOrEmpty means an empty reply goes to the failure branch rather than being
                ' stored as an unmapped word.
                If Not String.IsNullOrEmpty(sdata.Value) Then
                    aTextValue = sdata.Value.ToString
                    ' No "Unknown" case here either; such a word is kept raw with code 0.
                    Select Case aTextValue
                        Case "nonRecoverable"
                            aValue = 0
                            aTextValue = "Non Recoverable"
                        Case "critical"
                            aValue = 2
                            aTextValue = "Critical"
                        Case "nonCritical"
                            aValue = 4
                            aTextValue = "Non Critical"
                        Case "Normal"
                            aValue = 255
                            aTextValue = "Normal"
                        Case Else
                    End Select

                    snmpconf.LastValue = aValue
                    snmpconf.LastTextValue = aTextValue
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, aValue, aTextValue, sdata.DataLoss, sdata.ResponseTime)
                    Try
                        Dim existingBucket As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FANHEALTH")
                        If Not IsNothing(existingBucket) Then
                            existingBucket.Val = aValue
                            existingBucket.TextVal = aTextValue
                            existingBucket.DateTimeUTC = StatTime
                        Else
                            Dim DB As New DataBucket
                            DB.Key = "FANHEALTH"
                            DB.Description = "Fan Health"
                            DB.MonType = MonitorType.monHWH_Lenovo_BMC_FAN
                            DB.Val = aValue
                            DB.TextVal = aTextValue
                            DB.DateTimeUTC = StatTime
                            DB.Legend = "Health State"
                            snmpconf.DataBuckets.Add(DB)
                        End If
                    Catch ex As Exception

                    End Try
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = aValue
                    snmpconf.LastTextValue = aTextValue

                Else
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    ' The fixed prefix is joined with the reason from the reply; for example, a
                    ' StatusText of "Timeout" gives "SNMP Agent No Value received Timeout".
                    snmpconf.StatusText = "SNMP Agent No Value received " & sdata.StatusText
                    snmpconf.LastTextValue = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If
            Else
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim aindex As Integer = 0
            ' Action key is "HWHFANMONITOR_" plus MonitorID.
            aindex = LogMessageEventCollection.Find("HWHFANMONITOR_" & snmpconf.MonitorID)
            If aindex >= 0 Then
                Dim mLogAction As New mLogMessageEventAction
                mLogAction = LogMessageEventCollection(aindex)
                ' Receives the display text such as "Critical", and its result is saved by the
                ' call that follows.
                snmpconf = checkStringBasedMonitorThreshold(snmpconf, aTextValue, DeviceConfiguration, StatTime, mLogAction)
            Else

            End If
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' Failure here is logged and saved like in the other monitors, leaving LastTextValue
            ' empty.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHW_Lenovo_BMC_FAN ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try


    End Sub
End Class
