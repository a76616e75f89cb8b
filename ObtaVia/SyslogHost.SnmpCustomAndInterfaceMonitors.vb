' Polls a device's SNMP and WMI data and turns each reading into monitor status, stored statistics
' and threshold checks. MonitorSNMP_Custom reads one configured OID, either directly through
' snmpClient or through a network agent when the device names one. It converts the value by its
' reported data type and scale and keeps it in a CUSTOMVALUE data bucket. It writes status through
' ServerDBlog and calls checkSNMPMonitorThreshold when LogMessageEventCollection holds an action
' for that monitor. The interface methods walk DeviceConfiguration.SNMPInterfaces and choose a
' counter routine by interface type, SNMP version and 64-bit support, and those routines do the
' storing. Counter monitors keep their baseline on the SNMPMonitorConfiguration between calls, so
' the same instance must be passed on every poll.
Imports System.Threading
Imports System.Net.Mail
Imports System.Net
Imports System.Net.Sockets
Imports NSWMI
Imports PelbeVel
Imports FGReport
Imports nsvmware
Imports FGAlerter
Imports nswcf
Imports NeoSecTransfer
Imports SyslogClientServer.CSV
Imports NSslackClient
Imports NSMSTeams
Imports FGServerCommGeneral

Partial Public Class SyslogHost

    ''' <summary>
    ''' Runs one poll of a custom SNMP monitor. StatTime is the caller's sample time and is stamped
    ''' as MonitorUTCTime on every failure path, and on success before conversion. Each path that
    ''' does not throw ends with SNMP_UpdateMonitorStatus, so status is stored even when the read
    ''' fails. An exception is only logged, and the monitor keeps whatever fields were set before
    ''' it.
    ''' </summary>
    Public Sub MonitorSNMP_Custom(ByVal snmpconf As SNMPMonitorConfiguration, ByVal StatTime As Long)

        ' Starts as an empty object so the missing-agent branch can set Status and StatusText on
        ' it. The direct and agent calls replace it and may return Nothing, which is handled
        ' further down.
        Dim snmpdata As SNMP_Data = New SNMP_Data
        Try

            ' Without SNMP credentials nothing is polled, and the outermost Else records that as
            ' status 0.
            Dim dcred As DeviceCredential = DeviceConfiguration.CredentialSNMP
            If Not IsNothing(dcred) Then

                'Try to get Command SNMP

                If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                    ' An empty NetworkAgentID means the device is queried directly from this host,
                    ' with both community strings and the credential's protocol version.
                    snmpdata = snmpClient.getSNMP_Data(Me.IPAddress, dcred.CommunityRead, dcred.CommunityWrite, snmpconf.OID, dcred.ProtocolVersion)
                Else
                    'Via NetworkAgent
                    If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then
                        snmpdata = NetworkAgentService.NetworkAgent_SNMPGet(DeviceConfiguration.NetworkAgentID, Me.IPAddress, snmpconf.OID, dcred, 3000)
                    Else
                        ' When an agent is named but NetworkAgentExist does not find it, the poll
                        ' fails with this fixed text; there is no fallback to a direct query.
                        snmpdata.Status = False
                        snmpdata.StatusText = "No NetworkAgent Available"
                    End If
                End If

                'Return SNMP Data For Process Based Monitor 
                If Not IsNothing(snmpdata) Then
                    ' Status False covers both a client or agent failure and the missing-agent
                    ' case. It goes to the Else, which stores snmpdata.StatusText as the monitor
                    ' status.
                    If snmpdata.Status Then


                        ' Status is set to 1 before conversion. The counter branches below may
                        ' still replace StatusText with Calculating.
                        snmpconf.Status = 1
                        snmpconf.StatusText = snmpdata.StatusText

                        snmpconf.MonitorUTCTime = StatTime


                        'Calc delta values for counters 
                        If snmpdata.DataType = "Int" Or snmpdata.DataType = "Integer" Or snmpdata.DataType = "Int32" Or snmpdata.DataType = "UInt32" Then


                            ' Integer types are turned into deltas only when the monitor's
                            ' DataType is Counter. Otherwise the raw reading goes straight to
                            ' scaling.
                            If snmpconf.DataType = MonitorDataType.Counter Then 'Calculate Counter
                                ' RunFirstTime False means there is no baseline yet. The reading
                                ' is stored as the baseline, the result is forced to 0, StatusText
                                ' becomes Calculating, and the flag is set True. On later polls
                                ' CalcDelta gets the stored baseline and the new reading, for
                                ' example 1000 and 1500. Its result replaces snmpdata.Value, so
                                ' scaling works on the delta and not on the raw 1500.
                                If snmpconf.RunFirstTime = False Then
                                    snmpconf.OldCounterValue = snmpdata.Value
                                    snmpconf.OldTimestampValue = StatTime
                                    snmpconf.OldCounterStrValue = snmpdata.Value
                                    snmpconf.LastValue = 0
                                    snmpdata.Value = snmpconf.LastValue
                                    snmpconf.LastTextValue = "0"
                                    snmpconf.StatusText = "Calculating"
                                    snmpconf.RunFirstTime = True
                                Else
                                    ' The baseline is moved forward only after the delta is taken,
                                    ' so each poll is measured against the reading just before it.
                                    snmpconf.LastValue = CalcDelta(snmpconf.OldCounterValue, snmpdata.Value, snmpdata.DataType)
                                    snmpconf.LastTextValue = snmpconf.LastValue.ToString
                                    snmpconf.OldCounterValue = snmpdata.Value
                                    snmpconf.OldTimestampValue = StatTime
                                    snmpconf.OldCounterStrValue = snmpdata.Value.ToString
                                    snmpdata.Value = snmpconf.LastValue
                                End If
                            End If

                            ' Scaling applies to whichever value is left, the delta or the raw
                            ' reading. Divide rewrites snmpdata.Value, so the later threshold
                            ' check sees the scaled figure. Multiply writes the product only to
                            ' LastValue and LastTextValue and leaves snmpdata.Value unscaled.
                            Select Case snmpconf.ValueScaleType

                                Case ScaleType.AbsoluteValue
                                    snmpconf.LastValue = snmpdata.Value
                                    snmpconf.LastTextValue = CDbl(snmpdata.Value).ToString & " " & snmpconf.Legend
                                    'do nothing


                                Case ScaleType.Divide
                                    ' Example: a reading of 2048 with ValueScale 1024 and Legend
                                    ' KB gives LastValue 2 and LastTextValue "2 KB". The /
                                    ' operator produces a Double, so a ValueScale of 0 yields
                                    ' infinity or NaN rather than an exception.
                                    snmpdata.Value = CDbl(snmpdata.Value / snmpconf.ValueScale)
                                    snmpconf.LastValue = snmpdata.Value
                                    snmpconf.LastTextValue = snmpdata.Value.ToString & " " & snmpconf.Legend

                                Case ScaleType.Multiply
                                    snmpconf.LastValue = snmpdata.Value * snmpconf.ValueScale
                                    snmpconf.LastTextValue = CDbl(snmpdata.Value * snmpconf.ValueScale).ToString & " " & snmpconf.Legend

                            End Select


                        ElseIf snmpdata.DataType = "Gauge" Or snmpdata.DataType = "Gauge32" Then


                            ' Gauge readings are never turned into deltas, whatever the monitor's
                            ' DataType; only scaling applies.
                            Select Case snmpconf.ValueScaleType

                                Case ScaleType.AbsoluteValue
                                    snmpconf.LastValue = snmpdata.Value
                                    snmpconf.LastTextValue = CDbl(snmpdata.Value).ToString & " " & snmpconf.Legend
                                    'do nothing


                                Case ScaleType.Divide
                                    snmpdata.Value = CDbl(snmpdata.Value / snmpconf.ValueScale)
                                    snmpconf.LastValue = snmpdata.Value
                                    snmpconf.LastTextValue = snmpdata.Value.ToString & " " & snmpconf.Legend

                                Case ScaleType.Multiply
                                    snmpconf.LastValue = snmpdata.Value * snmpconf.ValueScale
                                    snmpconf.LastTextValue = CDbl(snmpdata.Value * snmpconf.ValueScale).ToString & " " & snmpconf.Legend

                            End Select

                        ElseIf snmpdata.DataType = "Counter32" Or snmpdata.DataType = "Counter64" Then


                            ' Counter32 and Counter64 follow the same baseline-then-delta rule as
                            ' the integer types. The two inner cases run identical steps and
                            ' differ only in the type name passed to CalcDelta.
                            If snmpconf.DataType = MonitorDataType.Counter Then 'Calculate Counter

                                If snmpconf.RunFirstTime = False Then
                                    snmpconf.OldCounterValue = snmpdata.Value
                                    snmpconf.OldTimestampValue = StatTime
                                    snmpconf.OldCounterStrValue = snmpdata.Value
                                    snmpconf.LastValue = 0
                                    snmpdata.Value = snmpconf.LastValue
                                    snmpconf.LastTextValue = "0"
                                    snmpconf.StatusText = "Calculating"
                                    snmpconf.RunFirstTime = True
                                Else
                                    Select Case snmpdata.DataType
                                        Case "Counter32"
                                            snmpconf.LastValue = CalcDelta(snmpconf.OldCounterValue, snmpdata.Value, snmpdata.DataType)
                                            snmpconf.LastTextValue = snmpconf.LastValue.ToString
                                            snmpconf.OldCounterValue = snmpdata.Value
                                            snmpconf.OldTimestampValue = StatTime
                                            snmpconf.OldCounterStrValue = snmpdata.Value.ToString
                                            snmpdata.Value = snmpconf.LastValue
                                        Case "Counter64"
                                            snmpconf.LastValue = CalcDelta(snmpconf.OldCounterValue, snmpdata.Value, snmpdata.DataType)
                                            snmpconf.LastTextValue = snmpconf.LastValue.ToString
                                            snmpconf.OldCounterValue = snmpdata.Value
                                            snmpconf.OldTimestampValue = StatTime
                                            snmpconf.OldCounterStrValue = snmpdata.Value.ToString
                                            snmpdata.Value = snmpconf.LastValue
                                    End Select

                                End If
                            End If

                            Select Case snmpconf.ValueScaleType

                                Case ScaleType.AbsoluteValue
                                    snmpconf.LastValue = snmpdata.Value
                                    snmpconf.LastTextValue = CDbl(snmpdata.Value).ToString & " " & snmpconf.Legend
                                    'do nothing


                                Case ScaleType.Divide
                                    snmpdata.Value = CDbl(snmpdata.Value / snmpconf.ValueScale)
                                    snmpconf.LastValue = snmpdata.Value
                                    snmpconf.LastTextValue = snmpdata.Value.ToString & " " & snmpconf.Legend

                                Case ScaleType.Multiply
                                    snmpconf.LastValue = snmpdata.Value * snmpconf.ValueScale
                                    snmpconf.LastTextValue = CDbl(snmpdata.Value * snmpconf.ValueScale).ToString & " " & snmpconf.Legend

                            End Select

                        ElseIf snmpdata.DataType = "TimeTicks" Then
                            ' For scaled TimeTicks the text is numeric, and the Legend is appended
                            ' only when it is set. Unlike the other types, Multiply here also
                            ' rewrites snmpdata.Value.
                            Select Case snmpconf.ValueScaleType

                                Case ScaleType.AbsoluteValue
                                    snmpconf.LastValue = snmpdata.Value
                                    ' Unscaled TimeTicks are shown as readable elapsed time, with
                                    ' no Legend, while LastValue keeps the raw tick count.
                                    snmpconf.LastTextValue = mdSyslogFunctions.getPrettyTimeFromTimeticks(snmpdata.Value)
                                    'do nothing


                                Case ScaleType.Divide
                                    snmpdata.Value = CDbl(snmpdata.Value / snmpconf.ValueScale)
                                    snmpconf.LastValue = snmpdata.Value
                                    If Not String.IsNullOrEmpty(snmpconf.Legend) Then
                                        snmpconf.LastTextValue = snmpdata.Value.ToString & " " & snmpconf.Legend
                                    Else
                                        snmpconf.LastTextValue = snmpdata.Value.ToString
                                    End If


                                Case ScaleType.Multiply
                                    snmpdata.Value = CDbl(snmpdata.Value * snmpconf.ValueScale)
                                    snmpconf.LastValue = snmpdata.Value
                                    If Not String.IsNullOrEmpty(snmpconf.Legend) Then
                                        snmpconf.LastTextValue = (snmpdata.Value).ToString & " " & snmpconf.Legend
                                    Else
                                        snmpconf.LastTextValue = snmpdata.Value.ToString
                                    End If

                            End Select
                        ElseIf snmpdata.DataType = "OctetString" Then

                            ' OctetString replies keep the agent's status text and always get a
                            ' text value. LastValue changes only when the string is numeric, so a
                            ' non-numeric reply leaves the previous LastValue in place. A Text
                            ' monitor matches no case here, so for it only LastTextValue changes.
                            snmpconf.StatusText = snmpdata.StatusText
                            snmpconf.LastTextValue = CStr(snmpdata.Value) & " " & snmpconf.Legend

                            Try
                                Select Case snmpconf.DataType
                                    Case MonitorDataType.Absolute
                                        If IsNumeric(snmpdata.Value) Then
                                            snmpconf.LastValue = snmpdata.Value
                                        End If
                                    Case MonitorDataType.Calculated
                                        If IsNumeric(snmpdata.Value) Then
                                            snmpconf.LastValue = snmpdata.Value
                                        End If
                                    Case MonitorDataType.Counter
                                        If IsNumeric(snmpdata.Value) Then
                                            snmpconf.LastValue = snmpdata.Value
                                        End If
                                End Select
                            Catch ex As Exception
                                ' The logged text includes the received string, so the
                                ' unconvertible value appears in the log.
                                RaiseEvent WriteToErrorLog("MonitorSNMP_Custom", "Failed to Convert OctetString to Numeric Value : " & snmpconf.LastTextValue & " " & ex.Message.ToString)
                            End Try
                        End If


                        'Add Databucket for General Data
                        Try
                            ' Each monitor has one bucket keyed CUSTOMVALUE. An existing bucket is
                            ' updated in place, otherwise a new one is appended, so repeated polls
                            ' never add duplicates. Text monitors fill TextVal and the other types
                            ' fill Val. Any exception here is discarded, so the status write and
                            ' threshold check still run.
                            Dim vmdataB = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "CUSTOMVALUE")
                            If Not IsNothing(vmdataB) Then 'Update
                                Select Case snmpconf.DataType
                                    Case MonitorDataType.Absolute
                                        vmdataB.Val = snmpconf.LastValue
                                        vmdataB.DataType = MonitorDataType.Absolute

                                    Case MonitorDataType.Text
                                        vmdataB.TextVal = snmpconf.LastTextValue.ToString
                                        vmdataB.DataType = MonitorDataType.Text

                                    Case MonitorDataType.Counter
                                        vmdataB.Val = snmpconf.LastValue
                                        vmdataB.DataType = MonitorDataType.Counter


                                    Case MonitorDataType.Calculated
                                        vmdataB.Val = snmpconf.LastValue
                                        vmdataB.DataType = MonitorDataType.Calculated
                                End Select


                                ' The timestamp is set after the Select, so a DataType outside the
                                ' four cases still gets a fresh time but no new value.
                                vmdataB.DateTimeUTC = snmpconf.MonitorUTCTime
                            Else
                                Dim vmdataBnew As New DataBucket

                                vmdataBnew.Key = "CUSTOMVALUE"
                                vmdataBnew.Description = snmpconf.Description
                                ' New buckets are always tagged MonitorBaseCPT, even when the
                                ' monitor's own MonType differs.
                                vmdataBnew.MonType = MonitorType.MonitorBaseCPT
                                Select Case snmpconf.DataType
                                    Case MonitorDataType.Absolute
                                        vmdataBnew.Val = snmpconf.LastValue
                                        vmdataBnew.DataType = MonitorDataType.Absolute

                                    Case MonitorDataType.Text
                                        vmdataBnew.TextVal = snmpconf.LastTextValue.ToString
                                        vmdataBnew.DataType = MonitorDataType.Text

                                    Case MonitorDataType.Counter
                                        vmdataBnew.Val = snmpconf.LastValue
                                        vmdataBnew.DataType = MonitorDataType.Counter

                                    Case MonitorDataType.Calculated
                                        vmdataBnew.Val = snmpconf.LastValue
                                        vmdataBnew.DataType = MonitorDataType.Calculated
                                End Select
                                vmdataBnew.DateTimeUTC = snmpconf.MonitorUTCTime
                                vmdataBnew.Legend = snmpconf.Legend

                                snmpconf.DataBuckets.Add(vmdataBnew)
                            End If
                        Catch ex As Exception
                        End Try

                        'Write to DB
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)


                        'Check Threshold
                        Dim old As Integer = 0
                        ' Looks up the event action registered under SNMPMONITOR_ plus MonitorID.
                        ' Any result below 0 is treated as no action configured.
                        old = LogMessageEventCollection.Find("SNMPMONITOR_" & snmpconf.MonitorID)

                        If old >= 0 Then

                            Dim eaction As New mLogMessageEventAction
                            eaction = LogMessageEventCollection.Item(old)

                            ' The threshold routine gets the converted snmpdata and returns the
                            ' configuration to keep, which replaces snmpconf before the final
                            ' status write. When no action is found, the value is stored directly
                            ' instead.
                            snmpconf = checkSNMPMonitorThreshold(snmpconf, snmpdata, DeviceConfiguration, StatTime, eaction)

                        Else

                            'Write plain CUSTOMVALUE 
                            If snmpconf.MonType = MonitorType.MonitorBaseCPT Then
                                ' Base monitors store LastValue together with the reading's
                                ' DataLoss flag. Monitors of any other MonType except CPU percent
                                ' store no data row here.
                                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, snmpconf.LastValue, "", snmpdata.DataLoss, 0)
                            ElseIf snmpconf.MonType = MonitorType.MonitorCPUPercent Then
                                ' CPU percent monitors go to the device CPU statistics. CInt
                                ' rounds halves to even, so 42.5 is stored as 42.
                                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, snmpconf.Device, CInt(snmpconf.LastValue))
                            End If
                        End If

                        'Update status
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Else
                        'SNMP Get FAIL
                        snmpconf.Status = 0
                        ' The client or agent error text becomes the monitor status, so the cause
                        ' of the failure is visible.
                        snmpconf.StatusText = snmpdata.StatusText
                        snmpconf.MonitorUTCTime = StatTime

                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                Else
                    ' Reached when the direct or agent call returns Nothing instead of a result
                    ' object.
                    snmpconf.Status = 0
                    snmpconf.StatusText = "Could not access SNMP Agent"
                    snmpconf.MonitorUTCTime = StatTime

                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                snmpconf.Status = 0
                snmpconf.StatusText = "No SNMP Credentials Applied to device"
                snmpconf.MonitorUTCTime = StatTime

                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMP_Custom", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Polls traffic counters for every interface configured on the device in one pass, and all
    ''' samples share the starttime taken at entry. The called snmpClient and agent routines receive
    ''' the data; this method only selects which routine to call. Each interface runs in its own
    ''' Try, so a failing interface is logged with its ID and the loop moves on to the next one.
    ''' </summary>
    Public Sub MonitorSNMP_Interfaces()
        Dim starttime As DateTime = Date.Now
        Dim dsw As New Stopwatch
        Try
            dsw.Reset()
            dsw.Start()

            Dim myInterface As SNMP_InterfaceTraffic

            ' Both the credential ID and the loaded credential object must be present. Each
            ' missing piece logs its own message, and no interface is polled.
            If Not String.IsNullOrEmpty(DeviceConfiguration.CredentialSNMP_ID) Then
                If Not IsNothing(DeviceConfiguration.CredentialSNMP) Then


                    For Each myInterface In DeviceConfiguration.SNMPInterfaces
                        Try
                        If myInterface.InterfaceType = SNMP_InterfaceType.Network Then
                            ' CollectStats gates only Network interfaces. StorageFibre interfaces
                            ' further down are polled whether or not it is set.
                            If myInterface.CollectStats Then

                                If Not String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                                    'Use NetworkAgent Data
                                    If DeviceConfiguration.CredentialSNMP.ProtocolVersion = 2 Or DeviceConfiguration.CredentialSNMP.ProtocolVersion = 3 Then
                                        Dim snmpifinfo As SNMP_IfIndexOperationalStatus

                                        ' Through an agent, only versions 2 and 3 are polled,
                                        ' using the 64-bit high-performance counters. A version 1
                                        ' device behind an agent is skipped.
                                        snmpifinfo = Global.ObtaVia.SNMPInterfaces.getSNMP_IfInterfaceHighPerfCounterNetworkAgent(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP, myInterface.InterfaceID, starttime, 0, 0)


                                        ' A Nothing result is still forwarded, with the error flag
                                        ' True instead of False, so the counter routine is told
                                        ' that this interface's sample failed.
                                        If Not IsNothing(snmpifinfo) Then
                                            'New Function
                                            snmpClient.ReturnSNMPInOutAllCountersNetworkAgent(DeviceConfiguration.IPAddress, myInterface.InterfaceID, starttime, snmpifinfo, False, 0, "")

                                        Else

                                            'Error
                                            snmpClient.ReturnSNMPInOutAllCountersNetworkAgent(DeviceConfiguration.IPAddress, myInterface.InterfaceID, starttime, snmpifinfo, True, 0, "")
                                        End If

                                    Else
                                        'SNMP Version 1  - no Counter 64
                                    End If
                                Else 'Use SNMP direct
                                    ' Direct polling: version 1 always uses the 32-bit counters.
                                    ' Version 2 uses the 64-bit counters only when the device is
                                    ' marked as supporting them. Any other version matches neither
                                    ' branch, and the interface is not polled.
                                    If DeviceConfiguration.CredentialSNMP.ProtocolVersion = 1 Then 'SNMP1
                                        snmpClient.getSNMP_IfInterfaceCounter(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, "", myInterface.InterfaceID, starttime, DeviceConfiguration.CredentialSNMP.ProtocolVersion, 0, 0)

                                    ElseIf DeviceConfiguration.CredentialSNMP.ProtocolVersion = 2 Then 'SNMP2
                                        If DeviceConfiguration.SNMPInterfacesSupport64bit Then
                                            snmpClient.getSNMP_IfInterfaceHighPerfCounter(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, "", myInterface.InterfaceID, starttime, 0, 0)
                                        Else 'Use 32bit
                                            snmpClient.getSNMP_IfInterfaceCounter(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, "", myInterface.InterfaceID, starttime, DeviceConfiguration.CredentialSNMP.ProtocolVersion, 0, 0)

                                        End If

                                    End If
                                End If
                            Else
                                'Do nothing, not allowed to collect
                            End If
                        ElseIf myInterface.InterfaceType = SNMP_InterfaceType.StorageFibre Then
                            ' Fibre channel polling uses both community strings and passes the
                            ' interface type through to the counter routine.
                            snmpClient.getSNMP_IfFibreChannelInterfaceCounter(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, myInterface.InterfaceID, starttime, 0, myInterface.InterfaceType)
                        End If
                        Catch ex As Exception
                            ' The entry names the interface ID and device address, so a single bad
                            ' interface can be found in the log.
                            RaiseEvent WriteToErrorLog("SNMPStatistics - snmpinterface ", "Interface " & myInterface.InterfaceID & " on " & Me.IPAddress & " : " & ex.Message)
                        End Try
                    Next

                Else
                    RaiseEvent WriteToErrorLog("SNMPStatistics - snmpinterface ", "No Credentials choosen for SNMP : " & Me.IPAddress)
                End If
            Else
                RaiseEvent WriteToErrorLog("SNMPStatistics - snmpinterface ", "No Credentials choosen for SNMP CredentialSNMP_ID is Empty : " & Me.IPAddress)
            End If
            dsw.Stop()
            ' Reached only when no exception occurs outside the per-interface handler. The outer
            ' exception handler is empty, so such a failure leaves neither a timing entry nor an
            ' error entry.
            RaiseEvent WriteToErrorLog("SNMPStatistics - snmpinterface ", snmpInterfaces.Count.ToString & " SNMP Interfaces " & Me.IPAddress & " " & dsw.ElapsedMilliseconds & " ms")
        Catch ex As Exception
        Finally
            dsw = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads counters for WMINetwork interfaces that have CollectStats set, and only while the
    ''' device has WMIEnable. Each query uses the interface name as well as its ID. All samples
    ''' share the starttime taken at entry. The pass time is logged through WriteToErrorLog, but an
    ''' exception ends the pass without any log entry because its handler is empty.
    ''' </summary>
    Public Sub MonitorWMI_Interfaces()
        'Test WMI
        Dim starttime As DateTime = Date.Now
        Dim dsw As New Stopwatch
        Try
            dsw.Reset()
            dsw.Start()

            If Not WMIAgent.IsConnected Then
                'Connect Failed or no WMI Credentials applied
            End If

            Dim myInterface As SNMP_InterfaceTraffic
            For Each myInterface In DeviceConfiguration.SNMPInterfaces

                ' Network and StorageFibre interfaces are skipped here; MonitorSNMP_Interfaces
                ' handles those.
                If myInterface.InterfaceType = SNMP_InterfaceType.WMINetwork Then

                    If myInterface.CollectStats Then
                        If DeviceConfiguration.WMIEnable Then
                            WMIAgent.WMIgetIfInterfaceCounter(DeviceConfiguration.IPAddress, myInterface.InterfaceName, myInterface.InterfaceID, starttime)

                        End If
                    End If

                End If

            Next

            dsw.Stop()
            RaiseEvent WriteToErrorLog("SNMPStatistics - WMIinterface ", "WMI on " & Me.IPAddress & " " & dsw.ElapsedMilliseconds & " ms")

        Catch ex As Exception
        Finally
            dsw = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads Cisco CPU load and memory use and free, then writes them with one shared timestamp.
    ''' Any exception is logged, and no monitor status is set.
    ''' </summary>
    Public Sub MonitorSNMPCisco_CPU_MEM()
        'Get CPU & Memory 
        Dim sampleIntervalUTC As Long
        ' CredentialSNMP is used without a Nothing check, so a device without SNMP credentials
        ' ends up in the Catch with only a log line.
        Try

            ' The timestamp is computed once, before any query, so the CPU row and the memory row
            ' carry the same sample time even though they are read one after the other.
            sampleIntervalUTC = datimeFunctions.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)

            'Write DATA to Database
            Dim tempVal As Long
            tempVal = snmpClient.getSNMPCiscoCPU5Min(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")
            ' INET_ATON(IPAddress) is the device key passed to the statistics writers, and the
            ' memory row uses the same key.
            ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(sampleIntervalUTC, INET_ATON(IPAddress), tempVal)
            ' The last CPU value is also cached on DeviceConfiguration, narrowed with CInt.
            DeviceConfiguration.LastCPUUsedVal = CInt(tempVal)

            Dim tempMemUsed As Long
            tempMemUsed = snmpClient.getSNMPCiscoMemUsed(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")

            Dim tempmemFree As Long
            tempmemFree = snmpClient.getSNMPCiscoMemFree(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, "")

            ' Memory is cached and written only after both used and free have been read. If either
            ' read throws, no memory value is cached or written, although the CPU row has already
            ' been stored.
            DeviceConfiguration.LastmemFreeVal = tempmemFree
            DeviceConfiguration.LastmemUsedVal = tempMemUsed
            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(sampleIntervalUTC, INET_ATON(IPAddress), tempMemUsed, tempmemFree, 0)


        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPCisco_CPU_MEM " & IPAddress & " ", ex.Message)
        End Try
    End Sub

#Region "Netapp"
    ''' <summary>
    ''' Reads total CPU percent for a Netapp device and records it as a device CPU statistic, a
    ''' TOTALCPUUSAGE data bucket and the monitor's status. The sample time comes from the caller.
    ''' Threshold checking uses the device-wide CPUMONITOR event action rather than one keyed by
    ''' monitor. On an exception, the monitor is stored with status 0 and the exception text.
    ''' </summary>
    Public Sub MonitorSNMPNetapp_CPU(ByVal snmpconf As SNMPMonitorConfiguration, ByVal stattime As Long)
        'Get CPU & Memory 
        Dim tempVal As Long 'total CPU USED
        Try

            ' Without an SNMP client, a 0% sample is still written for this time, the monitor is
            ' marked unavailable, and the method returns before any threshold check.
            If Not IsNothing(snmpClient) Then
                tempVal = snmpClient.getSNMPNetappCPU(IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, INET_ATON(IPAddress), tempVal)
                ' Check high CPU - Create Alert Netapp only current Value
                DeviceConfiguration.LastCPUUsedVal = CInt(tempVal)

                'Add Databucket for CPU Usage %
                Try
                    ' Follows the same keyed-bucket rule as the custom monitor: update the
                    ' existing TOTALCPUUSAGE bucket or append one. Errors here are ignored, so the
                    ' status fields are still set.
                    Dim vmdataB = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If Not IsNothing(vmdataB) Then
                        vmdataB.Val = tempVal
                        vmdataB.DateTimeUTC = stattime
                    Else
                        Dim vmdataBnew As New DataBucket

                        vmdataBnew.Key = "TOTALCPUUSAGE"
                        vmdataBnew.Description = "Total CPU Usage in %"
                        vmdataBnew.MonType = MonitorType.MonitorCPUPercent
                        vmdataBnew.Val = tempVal
                        vmdataBnew.DateTimeUTC = stattime
                        vmdataBnew.Legend = "%"

                        snmpconf.DataBuckets.Add(vmdataBnew)

                    End If
                Catch ex As Exception
                End Try
                ' The status fields are set only after a successful read. For example, a reading
                ' of 37 gives LastTextValue "Used 37%".
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = tempVal
                snmpconf.LastTextValue = "Used " & tempVal & "%"
            Else
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, INET_ATON(IPAddress), 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If

            Dim old As Integer = 0

            ' The threshold routine runs only when Find returns 0 or more, and its returned
            ' configuration replaces snmpconf.
            old = LogMessageEventCollection.Find("CPUMONITOR")

            If old >= 0 Then

                Dim eaction As New mLogMessageEventAction
                eaction = LogMessageEventCollection.Item(old)

                snmpconf = checkSystemMonitorThreshold(snmpconf, tempVal, DeviceConfiguration, stattime, eaction)
            Else

            End If

            ' Written in both outcomes of the lookup, after the threshold routine may have changed
            ' the status.
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPNetapp_CPU ", ex.Message)
            ' On failure the exception text is stored as the status text, and LastTextValue is
            ' cleared so no stale reading is shown.
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
#End Region

End Class
