' Polls hardware counters over SNMP for the device this SyslogHost part serves: Synology memory,
' QNAP storage, and Dell iDRAC CPU and memory health. Each method gets a reading either directly
' through snmpClient or, when DeviceConfiguration names a network agent, through that agent. It
' then records the sample in the statistics database, inserts or updates keyed DataBuckets on the
' passed SNMPMonitorConfiguration, and sets Status, StatusText and the last values. Where an event
' is configured under a key in LogMessageEventCollection it runs a threshold check, and it finally
' saves the configuration with SNMP_UpdateMonitorStatus. Every method catches its own exceptions,
' so a failed poll only marks that monitor as failed.
Imports System.Net
Imports System.Threading
Imports System.ServiceModel
Imports PelbeVel
Imports NSSnmpInfo
Imports System.Net.Sockets
Imports NSWMI
Imports System.Management
Imports System.Management.Automation
Imports PelbeVel.EventAction
Imports PelbeVel.PelbeVel
Imports NSPIXActions
Imports NSMSTeams
Imports RedFishApiStandard
Imports FGAlerter_SNMPTraps
Imports Newtonsoft.Json
Imports PelbeVel.ConfigurationSection

Partial Public Class SyslogHost

#Region "Module Properties" 'Contains all Properties

#End Region

#Region "Module Methodes" 'Contains all Methods


    ''' <summary>
    ''' Reads a Synology unit's memory counters, converts them to bytes and percentages, and
    ''' publishes them as a statistics row, buckets and the monitor's last value. StatTime stamps
    ''' the buckets, while the database row uses the local clock converted by DateToUtc, so the two
    ''' timestamps can differ.
    ''' </summary>
    Public Sub MonitorSNMPSynology_Memory(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        ' Computed once at the start, before the SNMP round trip, so whichever statistics row this
        ' call writes carries the time the poll began.
        Dim UTCdatetime As Long = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
        Dim snmpres As SNMP_Data

        ' An exception outside the per-bucket blocks is logged here and the monitor status is
        ' written as a failure.
        Try
            'Go Get the Current Value 
            '--------------------------

            If (String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID)) Then
                'Use Server SNMP Walk
                snmpres = snmpClient.getSNMPSynologyMemoryUsed(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            Else
                'Check NetworkAgent
                Dim bFound As Boolean = NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID)
                ' If the named agent is not registered, snmpres stays Nothing. The code below then
                ' takes the "No data retrieved" branch; there is no fallback to the direct SNMP
                ' path.
                If bFound = True Then
                    snmpres = NetworkAgent_Synology.NetworkAgent_getSNMPSynologyMemoryUsed(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP)
                End If
            End If

            ' Three outcomes are handled: no result object, a result the reader flagged as failed,
            ' and a good result. Each ends by saving the configuration, so the stored status
            ' reflects this poll.
            If Not IsNothing(snmpres) Then
                ' Status False is the reader's own report of a failed query, which is different
                ' from getting no object at all.
                If snmpres.Status = True Then

                    Dim FreeMEM As Long
                    Dim TotalMEM As Long
                    Dim UsedMEM As Long
                    Dim UsedMEMPerc As Long
                    Dim FreeMEMPerc As Long
                    ' Value(0), Value(1) and Value(2) are taken as total, used and free. Each is
                    ' multiplied by 1024 so the stored figures match the Bytes legend; for
                    ' example, a raw total of 8388608 becomes 8589934592.
                    TotalMEM = (snmpres.Value(0) * 1024)
                    UsedMEM = (snmpres.Value(1) * 1024)
                    FreeMEM = (snmpres.Value(2) * 1024)

                    ' "/" divides as Double and the Long assignment rounds half to even. Total 8
                    ' GiB with 3 GiB used gives 37.5, stored as 38; the 5 GiB free gives 62.5,
                    ' stored as 62. The two percentages need not sum to 100. A zero total gives
                    ' NaN or infinity, whose conversion to Long throws, and the outer Catch then
                    ' logs it and records a failed status.
                    UsedMEMPerc = (UsedMEM / TotalMEM) * 100
                    FreeMEMPerc = (FreeMEM / TotalMEM) * 100

                    '2023-11-21 - Add to DB
                    ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(UTCdatetime, INET_ATON(DeviceConfiguration.IPAddress), UsedMEM, FreeMEM, 0)


                    ' Each bucket is updated in its own Try, so an error on one key neither skips
                    ' the remaining buckets nor prevents the status update. Such errors are
                    ' dropped without logging.
                    Try
                        ' DataBucket() - for Total Mem
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = TotalMEM
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "TOTALSIZEMEMORY"
                            newDB.Description = "Total Memory size in Bytes"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = TotalMEM
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try

                    Try
                        ' DataBucket() - for Free Mem
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = FreeMEM
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "FREEMEMORY"
                            newDB.Description = "Free Memory in Bytes"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = FreeMEM
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try
                    ' The percentage buckets hold the rounded Long values computed above, so the
                    ' "%" legend always pairs with whole numbers.
                    Try
                        ' DataBucket() - for Free Mem %
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = FreeMEMPerc
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "FREEMEMORYPERCENT"
                            newDB.Description = "Free Memory in Percent"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = FreeMEMPerc
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "%"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' DataBucket() - for Used Mem
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = UsedMEM
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "USEDMEMORY"
                            newDB.Description = "Used Memory in Bytes"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = UsedMEM
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' DataBucket() - for Used Mem %
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = UsedMEMPerc
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "USEDMEMORYPERCENT"
                            newDB.Description = "Used Memory in Percent"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = UsedMEMPerc
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "%"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try

                    'WE HAVE A VALUE
                    '----------------------
                    snmpconf.Status = 1 'OK
                    ' StatusText is copied from the SNMP result rather than set to a fixed "OK",
                    ' so whatever text the reader returned on success is shown.
                    snmpconf.StatusText = snmpres.StatusText
                    ' LastValue carries the used percentage. The text built next starts with "Used
                    ' 38% - Free " in the 8 GiB example, followed by the CalcBytesShortSizeDescr
                    ' renderings of the free and total bytes.
                    snmpconf.LastValue = UsedMEMPerc

                    'FormatMemory
                    snmpconf.LastTextValue = "Used " & CStr(UsedMEMPerc) & "% - Free " & CalcBytesShortSizeDescr(FreeMEM) & " of " & CalcBytesShortSizeDescr(TotalMEM)

                    snmpconf.LastValue = UsedMEMPerc

                    'DATA STORED in DB - Check THRESHOLD / Monitor OK
                    '----------------------------------------------

                    'run checks
                    '-------------
                    Dim cnt As Integer = 0
                    ' The event configuration is looked up by MEMORYMONITOR_ plus this monitor's
                    ' ID. A negative result means none is configured, so the threshold step is
                    ' skipped and Status stays 1.
                    cnt = LogMessageEventCollection.Find("MEMORYMONITOR_" & CStr(snmpconf.MonitorID))
                    If cnt >= 0 Then
                        Dim oLogMsg As New mLogMessageEventAction
                        oLogMsg = LogMessageEventCollection.Item(cnt)

                        ' checkSystemMonitorThreshold receives the free byte count, not a
                        ' percentage, and returns a configuration. Assigning it back to snmpconf
                        ' means anything it changes is what SNMP_UpdateMonitorStatus writes next.
                        snmpconf = checkSystemMonitorThreshold(snmpconf, FreeMEM, DeviceConfiguration, StatTime, oLogMsg)
                    Else
                        'no event configured.
                    End If
                    ' Runs after the threshold check so the saved status includes its outcome.
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ElseIf snmpres.Status = False Then


                    'WE HAD A PROBLEM
                    '----------------------

                    RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPSynology_Memory", "Error : " & snmpres.StatusText)

                    '2023-11-21 - Add 0 to DB
                    ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(UTCdatetime, INET_ATON(DeviceConfiguration.IPAddress), 0, 0, 0)

                    ' A zero-filled statistics row was just written, so the table still gets a
                    ' sample for this poll when the device answered with an error. LastValue and
                    ' LastTextValue keep whatever the previous poll left.
                    snmpconf.Status = 0 'Monitor had a failure
                    snmpconf.StatusText = snmpres.StatusText

                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                ' Reached when the direct path returns Nothing or when the configured network
                ' agent is not found. No statistics row is written on this path.
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPSynology_Memory Storage ", "No data retrieved")
                snmpconf.Status = 0 'Monitor had a failure
                snmpconf.StatusText = "No data retrieved"

                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            ' LastTextValue is cleared so no earlier reading text remains beside the failed
            ' status.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPSynology_Memory ", ex.Message)
            snmpconf.Status = 0 'Monitor had a failure
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Finally
            'clear the var for next Loop cycle
            UTCdatetime = Nothing
            snmpres = Nothing


        End Try

    End Sub

    ''' <summary>
    ''' Follows the same flow as the Synology memory monitor, but for a QNAP storage volume selected
    ''' by snmpconf.OID, which is passed to both the direct reader and the agent reader. Values are
    ''' used as returned, without the 1024 scaling. They are written to the storage statistics table
    ''' together with the monitor ID and both percentages.
    ''' </summary>
    Public Sub MonitorSNMPQNAP_Storage(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Dim UTCdatetime As Long = DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)
        Dim snmpres As SNMP_Data

        ' An exception outside the per-bucket blocks is logged here and the monitor status is
        ' written as a failure.
        Try
            'Go Get the Current Value 
            '--------------------------

            If (String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID)) Then
                'Use Server SNMP Walk
                snmpres = snmpClient.getQNAPHostRessourcesStorageUsed(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, snmpconf.OID)  'Device SNMP CommunityString 
            Else
                'Check NetworkAgent
                Dim bFound As Boolean = NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID)
                If bFound = True Then
                    ' As with memory, an unknown agent leaves snmpres as Nothing and leads to the
                    ' "No data retrieved" branch.
                    snmpres = NetworkAgent_QNAP.NetworkAgent_getQNAPHostRessourcesStorageUsed(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
            End If

            If Not IsNothing(snmpres) Then
                If snmpres.Status = True Then

                    Dim TotalMEM As Long = snmpres.Value(0)
                    Dim UsedMEM As Long = snmpres.Value(1)
                    Dim FreeMEM As Long = snmpres.Value(2)

                    ' Both percentages are rounded independently when converted to Long: a total
                    ' of 1000 with 333 used and 667 free gives 33.3 and 66.7, stored as 33 and 67.
                    ' A zero total throws during the conversion and ends in the outer Catch.
                    Dim UsedMEMPerc As Long = (UsedMEM / TotalMEM) * 100
                    Dim FreeMEMPerc As Long = (FreeMEM / TotalMEM) * 100

                    '2023-11-21 - Add to DB
                    ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(UTCdatetime, INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, TotalMEM, UsedMEM, FreeMEM, FreeMEMPerc, UsedMEMPerc, 0)


                    Try
                        ' DataBucket() - for Total Mem
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = TotalMEM
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "TOTALSIZESTORAGE"
                            newDB.Description = "Total Storage size in Bytes"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = TotalMEM
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try

                    Try
                        ' DataBucket() - for Free Mem
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = FreeMEM
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "FREESTORAGE"
                            newDB.Description = "Free Storage in Bytes"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = FreeMEM
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' DataBucket() - for Free Mem %
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = FreeMEMPerc
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "FREESTORAGEPERCENT"
                            newDB.Description = "Free Storage in Percent"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = FreeMEMPerc
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "%"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' DataBucket() - for Used Mem
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = UsedMEM
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "USEDSTORAGE"
                            newDB.Description = "Used Storage in Bytes"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = UsedMEM
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' DataBucket() - for Used Mem %
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = UsedMEMPerc
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "USEDSTORAGEPERCENT"
                            newDB.Description = "Used Storage in Percent"
                            newDB.MonType = MonitorType.GenericNumeric
                            newDB.Val = UsedMEMPerc
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "%"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try

                    'WE HAVE A VALUE
                    '----------------------
                    snmpconf.Status = 1 'OK
                    snmpconf.StatusText = snmpres.StatusText
                    snmpconf.LastValue = UsedMEMPerc

                    'FormatMemory
                    snmpconf.LastTextValue = "Used " & CStr(UsedMEMPerc) & "% - Free " & CalcBytesShortSizeDescr(FreeMEM) & " of " & CalcBytesShortSizeDescr(TotalMEM)

                    snmpconf.LastValue = UsedMEMPerc

                    'DATA STORED in DB - Check THRESHOLD / Monitor OK
                    '----------------------------------------------

                    'run checks
                    '-------------
                    Dim cnt As Integer = 0
                    ' The event key is STORAGEMONITOR_ plus the monitor ID. As with memory, the
                    ' threshold check is given the free byte count.
                    cnt = LogMessageEventCollection.Find("STORAGEMONITOR_" & CStr(snmpconf.MonitorID))
                    If cnt >= 0 Then
                        Dim oLogMsg As New mLogMessageEventAction
                        oLogMsg = LogMessageEventCollection.Item(cnt)

                        snmpconf = checkSystemMonitorThreshold(snmpconf, FreeMEM, DeviceConfiguration, StatTime, oLogMsg)
                    Else
                        'no event configured.
                    End If
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ElseIf snmpres.Status = False Then


                    'WE HAD A PROBLEM
                    '----------------------

                    RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPQNAP_Storage", "Error : " & snmpres.StatusText)

                    '2023-11-21 - Add 0 to DB
                    ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(UTCdatetime, INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)

                    ' The zero-filled statistics row written just before this passes 100 as its
                    ' final argument, where the success path passes 0.
                    snmpconf.Status = 0 'Monitor had a failure
                    snmpconf.StatusText = snmpres.StatusText

                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPQNAP_Storage Storage ", "No data retrieved")
                snmpconf.Status = 0 'Monitor had a failure
                snmpconf.StatusText = "No data retrieved"

                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPQNAP_Storage ", ex.Message)
            snmpconf.Status = 0 'Monitor had a failure
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Finally
            'clear the var for next Loop cycle
            UTCdatetime = Nothing
            snmpres = Nothing


        End Try

    End Sub

    ''' <summary>
    ''' Reads a Dell iDRAC CPU health code and stores it as both a statistics sample and a CPUHEALTH
    ''' bucket. Unlike the memory and storage monitors, it checks snmpClient first and returns early
    ''' with a failed status if it is Nothing. It also uses the IPAddress member rather than
    ''' DeviceConfiguration.IPAddress.
    ''' </summary>
    Public Sub MonitorSNMPHWHDelliDrac_CPU(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Dim hWHEALTH As Long '2-Ok / 4-Critial
        Dim sNetworkAgentid As String = ""
        Try

            sNetworkAgentid = DeviceConfiguration.NetworkAgentID

            ' This snmpClient test guards both branches, so even the network-agent path is skipped
            ' when no client exists.
            If Not IsNothing(snmpClient) Then
                'Go Get the Current Value 
                '-------------------------
                Dim snmpres As SNMP_Data

                If (String.IsNullOrEmpty(sNetworkAgentid)) Then
                    snmpres = snmpClient.getSNMPHWH_Dell_iDrac_CPU(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                    ' If the direct read returns Nothing, this access throws, and the outer Catch
                    ' records the failure with the exception message.
                    hWHEALTH = snmpres.Value
                Else
                    ' The agent path returns the health code directly rather than an SNMP_Data, so
                    ' no status text, data-loss or response-time figure comes with this reading.
                    hWHEALTH = NetworkAgent_Dell_iDrac.NetworkAgent_getSNMPHWHDelliDrac_CPU(sNetworkAgentid, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If

                ' The health code goes through the CPU percent statistics writer and is stamped
                ' with StatTime, whereas the memory and storage monitors stamp rows with the local
                ' clock.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), hWHEALTH)

                Try
                    ' DataBucket() - for CPU HEALTH 
                    Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "CPUHEALTH")
                    If Not IsNothing(ExistingDataBucket) Then
                        ExistingDataBucket.Val = hWHEALTH
                        ExistingDataBucket.DateTimeUTC = StatTime
                    Else
                        ' Nothing exists ! Adding
                        Dim newDB As New DataBucket
                        newDB.Key = "CPUHEALTH"
                        newDB.Description = "CPU Health"
                        newDB.MonType = MonitorType.HWHealth
                        newDB.Val = hWHEALTH
                        newDB.DateTimeUTC = StatTime
                        newDB.Legend = "State"
                        snmpconf.DataBuckets.Add(newDB)
                    End If
                Catch ex As Exception

                End Try


                ' Status is set to OK for any code that was read, including a critical one.
                ' Interpreting the code is left to the threshold check below, if one is
                ' configured.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = hWHEALTH
                ' LastTextValue is just the code as digits, for example "4", with no text mapping
                ' like the one the memory health monitor applies.
                snmpconf.LastTextValue = hWHEALTH.ToString

            Else
                ' Without a client, a zero CPU sample is still written for this StatTime before
                ' the failed status is saved.
                ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(StatTime, INET_ATON(IPAddress), 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Exit Sub
            End If


            'DATA STORED in DB - Check THRESHOLD / Monitor OK
            '----------------------------------------------

            'run checks
            '-------------
            Dim cnt As Integer = 0
            ' This key has no monitor ID suffix, so every CPU health monitor that reaches here
            ' shares one event configuration. The memory, storage and iDRAC memory keys, by
            ' contrast, include the ID.
            cnt = LogMessageEventCollection.Find("HWHCPUMONITOR")
            If cnt >= 0 Then
                Dim oLogMsg As New mLogMessageEventAction
                oLogMsg = LogMessageEventCollection.Item(cnt)

                ' The raw health code is what gets compared. The returned configuration replaces
                ' snmpconf, so its changes reach the save below.
                snmpconf = checkSystemMonitorThreshold(snmpconf, hWHEALTH, DeviceConfiguration, StatTime, oLogMsg)
            Else
                'no event configured.
            End If

            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWHDelliDrac_CPU ", ex.Message)
            snmpconf.Status = 0 'Monitor had a failure
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub
    ''' <summary>
    ''' Reads a Dell iDRAC memory health code, maps it to text, and records both as monitor data and
    ''' a MEMHEALTH bucket. Codes 1 to 6 count as a successful read. Any other code ends the call as
    ''' a failed monitor without a threshold check. When a threshold check is configured, it
    ''' compares the mapped text instead of the number.
    ''' </summary>
    Public Sub MonitorSNMPHWHDelliDrac_Mem(snmpconf As SNMPMonitorConfiguration, StatTime As Long)
        Dim hWHEALTH As Long '2-Ok / 4-Critial
        Dim sHWHEALTH_TEXT As String = ""
        Dim sNetworkAgentid As String = ""
        Try

            sNetworkAgentid = DeviceConfiguration.NetworkAgentID

            If Not IsNothing(snmpClient) Then
                'Go Get the Current Value 
                '-------------------------
                Dim snmpres As SNMP_Data

                ' Both readers return SNMP_Data here, so a Nothing result from either one is
                ' handled by the Else branch below rather than by the outer Catch.
                If (String.IsNullOrEmpty(sNetworkAgentid)) Then
                    snmpres = snmpClient.getSNMPHWH_Dell_iDrac_Mem(IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                Else
                    snmpres = NetworkAgent_Dell_iDrac.NetworkAgent_getSNMPHWHDelliDrac_Mem(sNetworkAgentid, IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If

                If Not IsNothing(snmpres) Then
                    'WE HAVE A VALUE
                    '----------------------
                    hWHEALTH = snmpres.Value
                    '
                    ' 1=Other,2=Unknown,3=ok,4=nonCritical,5=critical,6=nonRecoverabl.
                    Select Case hWHEALTH
                        Case 1
                            sHWHEALTH_TEXT = "Other"
                        Case 2
                            sHWHEALTH_TEXT = "Unknown"
                        Case 3
                            sHWHEALTH_TEXT = "Ok"
                        Case 4
                            sHWHEALTH_TEXT = "Non Critical"
                        Case 5
                            sHWHEALTH_TEXT = "Critical"
                        Case 6
                            sHWHEALTH_TEXT = "Non Receveable"
                        Case Else
                            ' A code outside 1 to 6 lands here. The reader's StatusText becomes
                            ' the text, the sample is still recorded with it, and the monitor is
                            ' saved as failed with LastValue 0.
                            sHWHEALTH_TEXT = snmpres.StatusText

                            ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, hWHEALTH, sHWHEALTH_TEXT, snmpres.DataLoss, snmpres.ResponseTime)

                            'set status
                            snmpconf.Status = 0
                            snmpconf.StatusText = sHWHEALTH_TEXT
                            snmpconf.LastValue = 0
                            snmpconf.LastTextValue = "Monitor Failed"

                            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                            ' Returning here skips the bucket update and the threshold check, so
                            ' an existing MEMHEALTH bucket keeps its previous value and time.
                            Exit Sub
                    End Select

                    snmpconf.LastTextValue = sHWHEALTH_TEXT
                    ' The sample is recorded with the reader's own data-loss and response-time
                    ' figures; the failure branches below pass 100 and 0 in those positions.
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, hWHEALTH, sHWHEALTH_TEXT, snmpres.DataLoss, snmpres.ResponseTime)

                    Try
                        ' DataBucket() - for MEM HEALTH 
                        Dim ExistingDataBucket As DataBucket = mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "MEMHEALTH")
                        If Not IsNothing(ExistingDataBucket) Then
                            ExistingDataBucket.Val = hWHEALTH
                            ExistingDataBucket.TextVal = sHWHEALTH_TEXT
                            ExistingDataBucket.DateTimeUTC = StatTime
                        Else
                            ' Nothing exists ! Adding
                            Dim newDB As New DataBucket
                            newDB.Key = "MEMHEALTH"
                            newDB.Description = "Memory Health"
                            ' This bucket uses HWHealthText and fills TextVal, while the CPU
                            ' bucket uses HWHealth and sets no text.
                            newDB.MonType = MonitorType.HWHealthText
                            newDB.Val = snmpres.Value
                            newDB.TextVal = sHWHEALTH_TEXT
                            newDB.DateTimeUTC = StatTime
                            newDB.Legend = "Health State"
                            snmpconf.DataBuckets.Add(newDB)
                        End If
                    Catch ex As Exception

                    End Try

                    ' Any mapped code counts as a successful read, so even 5 (Critical) sets
                    ' Status 1 here. Judging the state is left to the text-based threshold check.
                    snmpconf.Status = 1
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = snmpres.Value
                    snmpconf.LastTextValue = sHWHEALTH_TEXT

                Else
                    ' Neither reader returned a result. A sample with value 0, empty text and data
                    ' loss 100 is recorded, and then the monitor is saved as failed.
                    ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                    snmpconf.Status = 0
                    snmpconf.StatusText = "Could not contact device"
                    snmpconf.LastTextValue = ""
                    Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If

            Else
                ' Unlike the CPU monitor, the no-client path here records a monitor data sample
                ' with data loss 100 rather than a statistics row.
                ServerDBlog.SNMP_AddMonitorData(snmpconf.Device, StatTime, snmpconf.MonitorID, 0, "", 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""
                Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                Exit Sub
            End If


            'DATA STORED in DB - Check THRESHOLD / Monitor OK
            '----------------------------------------------

            'run checks
            '-------------
            Dim cnt As Integer = 0
            ' The key is HWHMEMMONITOR_ plus the monitor ID. The string-based check receives the
            ' mapped text, for example "Non Critical" for code 4, not the number.
            cnt = LogMessageEventCollection.Find("HWHMEMMONITOR_" & CStr(snmpconf.MonitorID))
            If cnt >= 0 Then
                Dim oLogMsg As New mLogMessageEventAction
                oLogMsg = LogMessageEventCollection.Item(cnt)

                snmpconf = checkStringBasedMonitorThreshold(snmpconf, sHWHEALTH_TEXT, DeviceConfiguration, StatTime, oLogMsg)
            Else
                'no event configured.
            End If

            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

        Catch ex As Exception
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPHWHDelliDrac_Mem ", ex.Message)
            snmpconf.Status = 0 'Monitor had a failure
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            Call ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub


#End Region


End Class
