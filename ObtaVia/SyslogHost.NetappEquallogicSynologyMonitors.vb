' Polls storage usage from two kinds of SNMP devices and the five-minute CPU load of a Synology
' system. Each reading is published three ways: a statistics row in the server database, named
' data buckets on the monitor configuration, and the monitor's status fields. Each method follows
' the same order: fetch the reading, write the statistics row, upsert the buckets, set status and
' last values, run the threshold handler if a matching event action is registered, then save the
' status once. The methods share the partial class's snmpClient, DeviceConfiguration and
' LogMessageEventCollection, and they change the passed configuration in place before saving it.
' Missing data, device-reported errors and caught exceptions end in status 0 and a saved status
' instead of an exception reaching the caller.
Imports PelbeVel.FGEnums
Imports PelbeVel.modReportGeneral
Imports FGReport
Imports PelbeVel
Imports FGAlerter
Imports slack.webhook
Imports System.Net.Sockets
Imports System.Net
Imports System.Management
Imports FGReport.FGReportGenerator
Imports System.Timers
Imports NSSWRemoteFileGenerel
Imports NSSWRemoteFileGenerel.NSSWRemoteFileGenerel
Imports NSSnmpInfo.SNMP_Info
Imports NeoSecTransfer.clsSQLServer
Imports FGServerCommGeneral.FGComLibrary
Imports FGScheduler
Imports PelbeVel.FGAlerterSettings
Imports PelbeVel.mdNetworkDiscovery.NICNameValueMatch
Imports fgdblogging
Imports LiteDB
Imports NSMSTeams.clsTeamsMessage


Partial Public Class SyslogHost



    ''' <summary>
    ''' Polls one storage OID directly over SNMP and ignores NetworkAgentID. Any exception not
    ''' caught by a bucket block is logged by the outer Catch and saved as status 0 with the
    ''' exception message. This includes a missing snmpClient, DeviceConfiguration or
    ''' LogMessageEventCollection.
    ''' </summary>
    Public Sub MonitorSNMPNetapp_Storage(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)

        ' monSyncTime is rebuilt from the local clock at call time and is used only for the
        ' statistics row. Buckets are stamped with the caller's StatTime instead, so the two
        ' timestamps can differ.
        Dim monSyncTime As Long = datimeFunctions.DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToLongTimeString(), DateTime.Now.Year)
        Dim NetappStorageData As PelbeVel.SNMP_Data = Nothing
        Try
            ' This is always a direct SNMP query to DeviceConfiguration.IPAddress, using the
            ' device's read community, its protocol version and the monitor's OID. There is no
            ' network agent route in this method.
            NetappStorageData = snmpClient.getNetappHostRessourcesStorageUsed(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, snmpconf.OID)

            If Not IsNothing(NetappStorageData) Then

                If NetappStorageData.Status = True Then

                    ' Value(0), Value(1) and Value(2) are read as total, used and free, and each
                    ' is scaled by 1024. Example: values 8000, 1000 and 7000 give tsize 8,192,000,
                    ' useds 1,024,000 and freestorage 7,168,000.
                    Dim tsize As Long = NetappStorageData.Value(0) * 1024
                    Dim useds As Long = NetappStorageData.Value(1) * 1024
                    Dim freestorage As Long = NetappStorageData.Value(2) * 1024
                    ' Each percentage is divided as a Double and then converted to Long with
                    ' CType, which rounds halves to even. With the example above, used is 1/8, so
                    ' 12.5 rounds to 12, and free is 87.5, which rounds to 88. Both percentages
                    ' come from the same reading's tsize.
                    Dim freestoragepercent As Long = CType((freestorage / tsize) * 100, Long)
                    Dim usedstoragepercent As Long = CType((useds / tsize) * 100, Long)

                    ' The statistics row is written before any bucket or status change, so it is
                    ' stored even if a later step throws. The final argument is 0 on this success
                    ' path and 100 on the failure branch below.
                    mdDefaults.ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(monSyncTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, tsize, useds, freestorage, freestoragepercent, usedstoragepercent, 0)

                    ' Each bucket has its own Try with an empty Catch, so an error in one bucket
                    ' neither skips the remaining buckets nor stops the status update.
                    ' DataBucketKeyExist returns the existing bucket for a key or Nothing, and
                    ' updating in place keeps one bucket per key across polls.
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = tsize
                            subBucket.DateTimeUTC = StatTime
                        Else
                            ' A new bucket is created only when its key is not yet present, and it
                            ' carries the description, type and legend. Later polls change only
                            ' Val and DateTimeUTC.
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "TOTALSIZESTORAGE"
                            tmpBucket.Description = "Total Storage size in Bytes"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = tsize
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(tmpBucket)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = freestorage
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "FREESTORAGE"
                            tmpBucket.Description = "Free Storage in Bytes"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = freestorage
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(tmpBucket)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        ' The percentage buckets use the same INTDEC type as the byte buckets;
                        ' only the legend "%" tells them apart.
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = freestoragepercent
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "FREESTORAGEPERCENT"
                            tmpBucket.Description = "Free Storage in Percent"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = freestoragepercent
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "%"
                            snmpconf.DataBuckets.Add(tmpBucket)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = useds
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "USEDSTORAGE"
                            tmpBucket.Description = "Used Storage in Bytes"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = useds
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(tmpBucket)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = usedstoragepercent
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "USEDSTORAGEPERCENT"
                            tmpBucket.Description = "Used Storage in Percent"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = usedstoragepercent
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "%"
                            snmpconf.DataBuckets.Add(tmpBucket)
                        End If
                    Catch ex As Exception

                    End Try

                    ' Status 1 and the device's own StatusText are set before the threshold check,
                    ' which may change the configuration further. LastTextValue shows the free and
                    ' total byte counts through CalcBytesShortSizeDescr, and LastValue holds the
                    ' used percentage.
                    snmpconf.Status = 1
                    snmpconf.StatusText = NetappStorageData.StatusText
                    snmpconf.LastValue = usedstoragepercent
                    snmpconf.LastTextValue = "Used " & usedstoragepercent & "% - Free " & mdSyslogFunctions.CalcBytesShortSizeDescr(freestorage) & " of " & mdSyslogFunctions.CalcBytesShortSizeDescr(tsize)
                    snmpconf.LastValue = usedstoragepercent

                    Dim monitorIndex As Integer = 0
                    ' The event action is keyed per monitor by MonitorID. Find returns a negative
                    ' index when none is registered; in that case no threshold check runs, but the
                    ' status is still saved.
                    monitorIndex = Me.LogMessageEventCollection.Find("STORAGEMONITOR_" & snmpconf.MonitorID)
                    If monitorIndex >= 0 Then
                        Dim eventAction As New PelbeVel.mLogMessageEventAction
                        eventAction = Me.LogMessageEventCollection.Item(monitorIndex)
                        ' The threshold handler gets the free byte count as its value, not a
                        ' percentage. Its returned configuration replaces snmpconf, so the save
                        ' below stores whatever the handler changed.
                        snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, freestorage, DeviceConfiguration, StatTime, eventAction)
                    End If
                    ' The status is saved only once, after the threshold handler, so the handler's
                    ' changes are included.
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ElseIf NetappStorageData.Status = False Then
                    ' A reply with Status False still writes a zeroed statistics row. Buckets,
                    ' LastValue and LastTextValue are left as they were from the previous poll.
                    RaiseEvent WriteToErrorLog("SNMPStatistics - Netapp Storage", "Error : " & NetappStorageData.StatusText)

                    ' This zeroed row has 100 as its final argument, while the success path passes
                    ' 0.
                    mdDefaults.ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(monSyncTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)

                    snmpconf.Status = 0
                    snmpconf.StatusText = NetappStorageData.StatusText
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                ' When the client returns Nothing, no statistics row is written, unlike the Status
                ' False branch.
                RaiseEvent WriteToErrorLog("SNMPStatistics - Netapp Storage ", "No data retrieved")
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SNMPStatistics - Netapp Storage", "Error : " & ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Finally
            ' This block runs on every exit path and only clears the locals.
            monSyncTime = 0
            NetappStorageData = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Same flow as MonitorSNMPNetapp_Storage, except the query can go through a network agent and
    ''' the values are scaled by 1024 * 1024. Exceptions outside the bucket blocks are logged by
    ''' the outer Catch and saved as status 0 with the exception message.
    ''' </summary>
    Public Sub MonitorSNMPEquallogic_Storage(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal StatTime As Long)

        Dim monSyncTime As Long = datimeFunctions.DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToLongTimeString(), DateTime.Now.Year)
        Dim EquallogicStorageData As PelbeVel.SNMP_Data = Nothing

        Try
            ' An empty NetworkAgentID queries the device directly. Otherwise the request goes
            ' through the named agent, which receives the whole SNMP credential object rather than
            ' its separate fields.
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) = True Then
                EquallogicStorageData = snmpClient.getEqullogicHostRessourcesStorageUsed(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, snmpconf.OID)
            Else
                ' If the agent is not registered, EquallogicStorageData stays Nothing, and the No
                ' data retrieved branch below handles it.
                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) = True Then
                    EquallogicStorageData = NetworkAgent_Equllogic.NetworkAgent_getEqullogicHostRessourcesStorageUsed(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)
                End If
            End If


            If Not IsNothing(EquallogicStorageData) Then

                If EquallogicStorageData.Status = True Then

                    ' These values are scaled by 1024 * 1024 instead of 1024. Example: values 4, 3
                    ' and 1 give tsize 4,194,304, useds 3,145,728 and freestorage 1,048,576, so
                    ' used is 75% and free is 25%.
                    Dim tsize As Long = EquallogicStorageData.Value(0) * 1024 * 1024
                    Dim useds As Long = EquallogicStorageData.Value(1) * 1024 * 1024
                    Dim freestorage As Long = EquallogicStorageData.Value(2) * 1024 * 1024
                    Dim freestoragepercent As Long = CType((freestorage / tsize) * 100, Long)

                    Dim usedstoragepercent As Long = CType((useds / tsize) * 100, Long)

                    ' As in the Netapp method, the row is written before buckets and status are
                    ' touched, with 0 as the final argument on success.
                    mdDefaults.ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(monSyncTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, tsize, useds, freestorage, freestoragepercent, usedstoragepercent, 0)

                    ' The bucket keys, descriptions and legends match the Netapp method, so
                    ' readers of the buckets see both device kinds under the same keys.
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = tsize
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "TOTALSIZESTORAGE"
                            tmpBucket.Description = "Total Storage size in Bytes"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = tsize
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(tmpBucket)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = freestorage
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "FREESTORAGE"
                            tmpBucket.Description = "Free Storage in Bytes"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = freestorage
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "Bytes"

                            snmpconf.DataBuckets.Add(tmpBucket)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = freestoragepercent
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "FREESTORAGEPERCENT"
                            tmpBucket.Description = "Free Storage in Percent"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = freestoragepercent
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "%"
                            snmpconf.DataBuckets.Add(tmpBucket)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = useds
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "USEDSTORAGE"
                            tmpBucket.Description = "Used Storage in Bytes"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = useds
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(tmpBucket)

                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")
                        If IsNothing(subBucket) = False Then
                            subBucket.Val = usedstoragepercent
                            subBucket.DateTimeUTC = StatTime
                        Else
                            Dim tmpBucket As New PelbeVel.DataBucket
                            tmpBucket.Key = "USEDSTORAGEPERCENT"
                            tmpBucket.Description = "Used Storage in Percent"
                            tmpBucket.MonType = PelbeVel.MonitorType.INTDEC
                            tmpBucket.Val = usedstoragepercent
                            tmpBucket.DateTimeUTC = StatTime
                            tmpBucket.Legend = "%"
                            snmpconf.DataBuckets.Add(tmpBucket)

                        End If
                    Catch ex As Exception

                    End Try

                    snmpconf.Status = 1
                    snmpconf.StatusText = EquallogicStorageData.StatusText
                    snmpconf.LastValue = usedstoragepercent
                    snmpconf.LastTextValue = "Used " & usedstoragepercent & "% - Free " & mdSyslogFunctions.CalcBytesShortSizeDescr(freestorage) & " of " & mdSyslogFunctions.CalcBytesShortSizeDescr(tsize)
                    snmpconf.LastValue = usedstoragepercent

                    Dim monitorIndex As Integer = 0
                    ' This uses the same per-monitor key format as the Netapp method, and the
                    ' threshold check again receives free bytes rather than a percentage.
                    monitorIndex = Me.LogMessageEventCollection.Find("STORAGEMONITOR_" & snmpconf.MonitorID)
                    If monitorIndex >= 0 Then
                        Dim eventAction As New PelbeVel.mLogMessageEventAction
                        eventAction = Me.LogMessageEventCollection.Item(monitorIndex)
                        snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, freestorage, DeviceConfiguration, StatTime, eventAction)
                    End If
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)

                ElseIf EquallogicStorageData.Status = False Then
                    RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPEquallogic_Storage", "Error : " & EquallogicStorageData.StatusText)

                    ' This zeroed statistics row has 100 as its final argument, matching the
                    ' Netapp failure branch.
                    mdDefaults.ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(monSyncTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)

                    snmpconf.Status = 0
                    snmpconf.StatusText = EquallogicStorageData.StatusText
                    mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                End If
            Else
                ' This branch is reached both when the query returns Nothing and when the
                ' configured agent is not registered. No statistics row is written here.
                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPEquallogic_Storage Storage ", "No data retrieved")
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"
                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorSNMPEquallogic_Storage", "Error : " & ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Finally
            monSyncTime = 0
            EquallogicStorageData = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reads the Synology 5-minute CPU load. As in the storage methods, exceptions here are logged
    ''' and saved as status 0 with the exception message.
    ''' </summary>
    Public Sub MonitorSNMPSynology_CPU(ByVal snmpconf As PelbeVel.SNMPMonitorConfiguration, ByVal stattime As Long)


        Dim NetAgentID As String = ""

        Try
            ' Unlike the storage methods, this one addresses the device by Me.IPAddress, while the
            ' credentials still come from DeviceConfiguration.
            NetAgentID = Me.DeviceConfiguration.NetworkAgentID
            Dim cpuusage As Long
            ' snmpClient is checked even when the agent route would be used, so a missing client
            ' reports SNMP Agent Not available whatever NetworkAgentID holds.
            If IsNothing(snmpClient) = False Then
                If String.IsNullOrEmpty(NetAgentID) Then
                    ' The direct query takes no OID from snmpconf; the client method itself
                    ' determines which value is read.
                    cpuusage = snmpClient.getSNMPSynology_CPU_Load5(Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP.CommunityRead, Me.DeviceConfiguration.CredentialSNMP.ProtocolVersion)
                Else
                    ' An unregistered agent is logged, a 0% sample is written as without an SNMP
                    ' helper, and status 0 is saved with "No data retrieved".
                    If NetworkAgentService.NetworkAgentExist(NetAgentID) = True Then
                        cpuusage = NetworkAgent_Synology.NetworkAgent_getSNMPSynologyCPU5Min(NetAgentID, Me.IPAddress, Me.DeviceConfiguration.CredentialSNMP)
                    Else
                        cpuusage = 0
                        mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, mdDefaults.INET_ATON(Me.IPAddress), 0)
                        RaiseEvent WriteToErrorLog("Error in MonitorSNMPSynology_CPU ", "No data retrieved")
                        snmpconf.Status = 0
                        snmpconf.StatusText = "No data retrieved"
                        snmpconf.LastTextValue = ""
                        mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub
                    End If
                End If

                ' CInt narrows the Long reading for the device's last CPU value and for the
                ' statistics row, while the bucket and LastValue keep the Long.
                Me.DeviceConfiguration.LastCPUUsedVal = CInt(cpuusage)


                ' Here the statistics row uses the caller's stattime, not a timestamp built inside
                ' the method as in the storage methods.
                mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, mdDefaults.INET_ATON(Me.IPAddress), CInt(cpuusage))
                ' This follows the same upsert pattern as the storage buckets, but the bucket is
                ' typed USAGEPERCENT. An error here is swallowed, so the status is still set.
                Try
                    Dim subBucket As PelbeVel.DataBucket = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALCPUUSAGE")
                    If IsNothing(subBucket) = False Then
                        subBucket.Val = cpuusage
                        subBucket.DateTimeUTC = stattime
                    Else
                        Dim tmpBucket As New PelbeVel.DataBucket
                        tmpBucket.Key = "TOTALCPUUSAGE"
                        tmpBucket.Description = "Total CPU Usage in %"
                        tmpBucket.MonType = PelbeVel.MonitorType.USAGEPERCENT
                        tmpBucket.Val = cpuusage
                        tmpBucket.DateTimeUTC = stattime
                        tmpBucket.Legend = "%"
                        snmpconf.DataBuckets.Add(tmpBucket)
                    End If
                Catch ex As Exception

                End Try
                ' StatusText is a fixed "OK" here, unlike the storage methods, which copy the
                ' device's status text. The status is not saved yet; that happens after the
                ' threshold check below.
                snmpconf.Status = 1
                snmpconf.StatusText = "OK"
                snmpconf.LastValue = cpuusage
                snmpconf.LastTextValue = "Used " & cpuusage & "%"
            Else
                ' Without an SNMP client a 0% sample is still written for this stattime. The
                ' method then saves status 0 and returns before any threshold check.
                mdDefaults.ServerDBlog.WriteDataDeviceCPUPercentStatisticsToDB(stattime, mdDefaults.INET_ATON(Me.IPAddress), 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "SNMP Agent Not available"
                snmpconf.LastTextValue = ""

                mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If
            Dim monitorIndex As Integer = 0
            ' Unlike the storage methods, the event action key is the fixed CPUMONITOR rather than
            ' one built from MonitorID. The threshold handler receives the CPU percentage itself.
            monitorIndex = Me.LogMessageEventCollection.Find("CPUMONITOR")
            If monitorIndex >= 0 Then
                Dim eventAction As New PelbeVel.mLogMessageEventAction
                eventAction = Me.LogMessageEventCollection.Item(monitorIndex)
                snmpconf = mdThresholdHandler.checkSystemMonitorThreshold(snmpconf, cpuusage, DeviceConfiguration, stattime, eventAction)
            End If
            ' This line is reached only on the successful reading path, because both failure
            ' branches save their own status and exit early.
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        Catch ex As Exception
            ' An exception after the reading leaves LastCPUUsedVal, the statistics row and any
            ' bucket already updated, while the saved status becomes 0 with the exception message.
            RaiseEvent WriteToErrorLog("Error in MonitorSNMPSynology_CPU ", ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            mdDefaults.ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub
End Class
