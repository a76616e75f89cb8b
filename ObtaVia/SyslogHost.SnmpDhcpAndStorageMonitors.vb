' Polls SNMP readings for the current device (DeviceConfiguration): free and used addresses of one
' Windows DHCP scope, and used storage in two value layouts. Each routine takes a monitor
' configuration and a caller-supplied StatTime, queries the device directly through snmpClient or,
' for storage, through a network agent. It writes a row to ServerDBlog, refreshes keyed entries in
' the monitor's DataBuckets, and sets Status, StatusText, LastValue and LastTextValue. If an alert
' action is registered in LogMessageEventCollection, it runs checkSystemMonitorThreshold. Each
' outcome, whether success, device error, missing response or exception, ends with
' SNMP_UpdateMonitorStatus so the stored monitor state follows the latest poll.
Imports System.Management.Automation.Runspaces
Imports System.Management.Automation
Imports System.DirectoryServices.Protocols
Imports System.Net
Imports System.Net.Sockets
Imports PelbeVel
Imports PelbeVel.mdSyslogFunctions
Imports ObtaVia.SyslogHost
Imports ObtaVia.NSSyslogJobs
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Data.SqlClient
Imports fgdblogging.mdSQL
Imports fgdblogging
Imports System.ComponentModel
Imports ObtaVia.Common
Imports System.ServiceModel
Imports NSWCF
Imports NSWMI
Imports FortiGate
Imports RedFishApiStandard

Partial Public Class SyslogHost





    ''' <summary>
    ''' Polls one Windows DHCP scope over SNMP, stores the reading, refreshes the monitor's data
    ''' buckets and status, and runs the alert threshold on the free-address count. Any exception is
    ''' logged by the outer Catch and marks the monitor failed, so the caller never sees a failure.
    ''' </summary>
    Public Sub MonitorSNMP_WindowsDHCP(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        ' Stays Nothing when no reply object comes back, which the routine handles apart from a
        ' reply whose Status is False.
        Dim resp As PelbeVel.SNMP_Data
        ' Rows written to the database are stamped with this value, built from the current clock
        ' through DateToUtc. The buckets use the caller's StatTime, so the two stamps can differ.
        Dim GetDateTime As Long = DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToLongTimeString, DateTime.Now.Year)

        ' The device reports only used and free counts; AvailAddresses is derived later as their
        ' sum.
        Dim UsedAddresses As Long
        Dim FreeAddresses As Long
        Dim AvailAddresses As Long

        Try
            ' The SNMP call below reads CommunityRead and ProtocolVersion from the credential, so
            ' the credential is checked first. This path still writes a failure row and sets
            ' status 0, so the monitor shows as failed rather than keeping its previous reading.
            If IsNothing(DeviceConfiguration.CredentialSNMP) Then

                RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP", "Error No SNMP Credentials applied, apply credentials in Device Properties")
                ' Failure rows pass 0, 0, 100, 0 in the value slots where a successful poll passes
                ' free, free, 0 and the response time; the other failure branch uses the same
                ' pattern.
                ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), GetDateTime, snmpconf.MonitorID, 0, 0, 100, 0)
                snmpconf.Status = 0
                snmpconf.StatusText = "No SNMP Credentials applied, apply credentials in Device Properties"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Exit Sub
            End If


            ' The query is built from the device IP, the read community, the protocol version and
            ' the monitor's own OID.
            resp = snmpClient.getWindowsDHCPUsage(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, snmpconf.OID)


            If Not IsNothing(resp) Then

                If resp.Status = True Then


                    ' Value(0) is taken as used and Value(1) as free. A value that cannot be
                    ' converted throws into the outer Catch. For example, 40 used and 210 free
                    ' give a total of 250.
                    UsedAddresses = CType(resp.Value(0), Long)
                    FreeAddresses = CType(resp.Value(1), Long)
                    AvailAddresses = FreeAddresses + UsedAddresses

                    ' The free count fills both value slots of the monitor-data row, and the
                    ' reply's response time goes in the last slot.
                    ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), GetDateTime, snmpconf.MonitorID, FreeAddresses, FreeAddresses, 0, resp.ResponseTime)
                    ' Each bucket has its own Try with an empty Catch, so a failure on one bucket
                    ' skips only that bucket while the others and the status update still run.
                    Try

                        ' DataBucketKeyExist returns the bucket with this key or Nothing. An
                        ' existing bucket is updated in place, so the list keeps one entry per key
                        ' across polls; otherwise a new bucket is appended.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALDHCPADDR")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = AvailAddresses
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "TOTALDHCPADDR"
                            dataitem.Description = "Total Addreses in DHCP Scope"
                            dataitem.MonType = PelbeVel.MonitorType.DHCPMONITOR
                            dataitem.Val = AvailAddresses
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try

                    Try

                        ' Same update-or-create step for the free count, keyed FREEDHCPADDR.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEDHCPADDR")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = FreeAddresses
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "FREEDHCPADDR"
                            dataitem.Description = "Free Addresses in Scope"
                            dataitem.MonType = PelbeVel.MonitorType.DHCPMONITOR
                            dataitem.Val = FreeAddresses
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try

                    Try

                        ' Same step for the used count, keyed USEDDHCPADDR.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDDHCPADDR")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = UsedAddresses
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "USEDDHCPADDR"
                            dataitem.Description = "Used Addresses in Scope"
                            dataitem.MonType = PelbeVel.MonitorType.DHCPMONITOR
                            dataitem.Val = UsedAddresses
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try
                    ' The status fields are filled before the threshold check, which receives
                    ' snmpconf. With 210 free of 250, LastTextValue reads "Free Addresses 210 - of
                    ' 250" and LastValue is 210.
                    snmpconf.Status = 1
                    snmpconf.StatusText = resp.StatusText
                    snmpconf.LastValue = FreeAddresses
                    snmpconf.LastTextValue = "Free Addresses " & FreeAddresses & " - of " & AvailAddresses
                    snmpconf.LastValue = FreeAddresses

                    Dim idx As Integer = 0
                    ' An alert action is looked up by "DHCPMONITOR_" plus the monitor ID, for
                    ' example "DHCPMONITOR_17". A negative index means none is registered, and the
                    ' threshold check is skipped.
                    idx = LogMessageEventCollection.Find("DHCPMONITOR_" & snmpconf.MonitorID)
                    If idx >= 0 Then

                        Dim eventAction As New PelbeVel.mLogMessageEventAction
                        eventAction = LogMessageEventCollection.Item(idx)
                        ' The threshold is tested against the free-address count. The returned
                        ' configuration replaces snmpconf, so whatever the check changes is what
                        ' the next call persists.
                        snmpconf = checkSystemMonitorThreshold(snmpconf, FreeAddresses, DeviceConfiguration, StatTime, eventAction)
                    Else

                    End If


                    ' Persists the status, last values and any changes made by the threshold
                    ' check.
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Else
                    If resp.Status = False Then

                        ' The device answered but reported a failure; its text is logged and kept
                        ' as StatusText.
                        RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP", "Error : " & resp.StatusText)
                        ServerDBlog.SNMP_AddMonitorData(mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), GetDateTime, snmpconf.MonitorID, 0, 0, 100, 0)
                        snmpconf.Status = 0
                        snmpconf.StatusText = resp.StatusText
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                End If
            Else
                ' Without a reply object, only the status is updated; no monitor-data row is
                ' written here, unlike the other failure paths.
                RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP ", "No data retrieved")
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            ' Exceptions from the query, the value conversions or the database calls end here.
            ' LastTextValue is cleared so a failed monitor does not keep showing an old reading.
            RaiseEvent WriteToErrorLog("SNMPStatistics - DHCP", "Error : " & ex.Message)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try
    End Sub

    ''' <summary>
    ''' Reads storage size and usage through snmpClient, or through the Linux network agent when the
    ''' device has a NetworkAgentID. It then converts the values to bytes and percentages and
    ''' updates the row, buckets, status and threshold in the same way as the DHCP monitor.
    ''' </summary>
    Public Sub MonitorSNMP_Storage(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Try
            ' Declared inside Try, so the Catch below cannot use it and builds its own timestamp.
            Dim GetDateTime As Long = DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToLongTimeString, DateTime.Now.Year)

            Dim resp As PelbeVel.SNMP_Data


            ' The direct path reads CredentialSNMP with no prior Nothing check. If it is missing,
            ' the exception lands in the outer Catch, which logs it and marks the monitor failed.
            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                ' With no agent assigned, the device is queried directly over SNMP.
                resp = snmpClient.getHostRessourcesStorageUsed(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, snmpconf.OID)
            Else
                ' If an agent ID is set but the agent is not found, resp is never assigned and
                ' stays Nothing, so the routine takes the "No data retrieved" branch.
                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then

                    ' The agent receives the whole credential object instead of the separate
                    ' community and version fields.
                    resp = NetworkAgent_Linux.NetworkAgent_getHostRessourcesStorageUsed(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)

                End If
            End If

            ' A reply object is required before any of its values are read.
            If Not IsNothing(resp) Then
                'Index(1) = Unit
                'Index(2) = Size
                'Index(3) = Used

                If resp.Status = True Then

                    ' The code reads Value(0) as the allocation unit, Value(1) as the size and
                    ' Value(2) as the used amount, with size and used counted in units. For
                    ' example, a unit of 4096 and a size of 250,000 give 1,024,000,000 bytes.
                    Dim fact As Long = resp.Value(0)
                    Dim totsize As Long = fact * resp.Value(1)
                    Dim usedsize As Long = fact * resp.Value(2)

                    ' Free space is derived, not read. If used is 614,400,000 of 1,024,000,000
                    ' bytes, free is 409,600,000.
                    Dim freesize As Long = totsize - usedsize
                    ' The / operator divides as Double, and CType rounds to the nearest Long. For
                    ' example, 300 / 1000 gives 30. A zero total produces NaN, and converting it
                    ' throws into the outer Catch, which logs it and marks the monitor failed.
                    Dim pctusedsize As Long = CType(usedsize / totsize * 100, Long)
                    ' With the figures above, used is 60 percent and free is 40 percent.
                    Dim FreeSizePercent As Long = CType(freesize / totsize * 100, Long)

                    ' A successful row passes 0 in the last slot; the failure rows below pass
                    ' zeros with 100 in that slot.
                    ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(GetDateTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, totsize, usedsize, freesize, FreeSizePercent, pctusedsize, 0)


                    ' Each of the five storage buckets is updated or created by key in its own
                    ' Try. An error on one bucket leaves the others and the status update
                    ' unaffected.
                    Try

                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = totsize
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "TOTALSIZESTORAGE"
                            dataitem.Description = "Total Storage size in Bytes"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = totsize
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try

                    Try

                        ' Free bytes, keyed FREESTORAGE.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = freesize
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "FREESTORAGE"
                            dataitem.Description = "Free Storage in Bytes"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = freesize
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try

                    Try

                        ' Free percentage, keyed FREESTORAGEPERCENT, with "%" as the legend
                        ' instead of "Bytes".
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = FreeSizePercent
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "FREESTORAGEPERCENT"
                            dataitem.Description = "Free Storage in Percent"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = FreeSizePercent
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "%"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try
                    Try

                        ' Used bytes, keyed USEDSTORAGE.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = usedsize
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "USEDSTORAGE"
                            dataitem.Description = "Used Storage in Bytes"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = usedsize
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try

                    Try

                        ' Used percentage, keyed USEDSTORAGEPERCENT.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = pctusedsize
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "USEDSTORAGEPERCENT"
                            dataitem.Description = "Used Storage in Percent"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = pctusedsize
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "%"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try
                    ' LastValue holds the used percentage, and LastTextValue combines it with the
                    ' free and total sizes formatted by CalcBytesShortSizeDescr.
                    snmpconf.Status = 1
                    snmpconf.StatusText = resp.StatusText
                    snmpconf.LastValue = pctusedsize
                    snmpconf.LastTextValue = "Used " & pctusedsize & "% - Free " & CalcBytesShortSizeDescr(freesize) & " of " & CalcBytesShortSizeDescr(totsize)
                    snmpconf.LastValue = pctusedsize

                    Dim idx As Integer = 0
                    ' The alert action is looked up by "STORAGEMONITOR_" plus the monitor ID. A
                    ' negative index skips the threshold check.
                    idx = LogMessageEventCollection.Find("STORAGEMONITOR_" & snmpconf.MonitorID)
                    If idx >= 0 Then

                        Dim eventAction As New PelbeVel.mLogMessageEventAction
                        eventAction = LogMessageEventCollection.Item(idx)
                        ' The threshold check receives free bytes, not the percentage stored in
                        ' LastValue. Its returned configuration replaces snmpconf before it is
                        ' persisted.
                        snmpconf = checkSystemMonitorThreshold(snmpconf, freesize, DeviceConfiguration, StatTime, eventAction)
                    Else

                    End If


                    ' Persists the status and any changes from the threshold check.
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Else
                    If resp.Status = False Then

                        ' A failed reply is logged and stored as a zero-size row with 100 in the
                        ' last slot, and the monitor is set to status 0.
                        RaiseEvent WriteToErrorLog("SNMPStatistics - Storage", "Error : " & resp.StatusText)
                        ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(GetDateTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
                        snmpconf.Status = 0
                        snmpconf.StatusText = resp.StatusText
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                End If
            Else
                ' No storage row is written when no reply object exists; only the status is
                ' updated.
                RaiseEvent WriteToErrorLog("SNMPStatistics - Storage ", "No data retrieved")
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SNMPStatistics - Storage", "Error : " & ex.Message)
            ' GetDateTime is out of scope here, so the timestamp is rebuilt from the clock for the
            ' failure row.
            ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToLongTimeString, DateTime.Now.Year), mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            ' Clearing the text keeps a stale usage summary from showing next to a failed status.
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    ''' <summary>
    ''' Same flow and bucket keys as MonitorSNMP_Storage, but it uses separate snmpClient and agent
    ''' queries whose reply already holds total, used and free amounts.
    ''' </summary>
    Public Sub MonitorSNMP_Storage_Ubuntu(snmpconf As SNMPMonitorConfiguration, StatTime As Long)

        Try
            Dim GetDateTime As Long = DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToLongTimeString, DateTime.Now.Year)
            Dim resp As PelbeVel.SNMP_Data

            If String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                ' CredentialSNMP is read without a Nothing check; if it is missing, the exception
                ' goes to the outer Catch.
                resp = snmpClient.getHostRessourcesStorageUsedUbuntu(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.ProtocolVersion, snmpconf.OID)

            Else
                ' If the agent cannot be found, resp stays Nothing and the routine takes the "No
                ' data retrieved" branch.
                If NetworkAgentService.NetworkAgentExist(DeviceConfiguration.NetworkAgentID) Then

                    resp = NetworkAgent_Linux.NetworkAgent_getHostRessourcesStorageUsedUbuntu(DeviceConfiguration.NetworkAgentID, DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP, snmpconf.OID)

                End If
            End If

            If Not IsNothing(resp) Then

                ' Only a reply with Status True is turned into byte figures.
                If resp.Status = True Then

                    ' The code reads Value(0) as total, Value(1) as used and Value(2) as free,
                    ' each scaled by 1024. For example, 2,000,000 becomes 2,048,000,000 bytes.
                    ' Free is read from the reply rather than computed, so the three values need
                    ' not add up and the two percentages need not sum to 100.
                    Const fact As Integer = 1024
                    Dim totsize As Long = resp.Value(0) * fact
                    Dim usedsize As Long = resp.Value(1) * fact
                    Dim freesize As Long = resp.Value(2) * fact
                    ' A zero total makes this conversion throw, and the outer Catch logs it and
                    ' marks the monitor failed. Otherwise, 250,000 of 1,000,000 rounds to 25.
                    Dim pctusedsize As Long = CType(usedsize / totsize * 100, Long)
                    Dim FreeSizePercent As Long = CType(freesize / totsize * 100, Long)

                    ' Same row layout as the other storage monitor, with 0 in the last slot on
                    ' success.
                    ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(GetDateTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, totsize, usedsize, freesize, FreeSizePercent, pctusedsize, 0)


                    ' The bucket keys match MonitorSNMP_Storage, so both storage variants fill the
                    ' same five entries. Each bucket has its own Try so that one failing bucket
                    ' does not stop the rest.
                    Try

                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = totsize
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "TOTALSIZESTORAGE"
                            dataitem.Description = "Total Storage size in Bytes"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = totsize
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try

                    Try

                        ' Free bytes as read from the reply, keyed FREESTORAGE.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = freesize
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "FREESTORAGE"
                            dataitem.Description = "Free Storage in Bytes"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = freesize
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try

                    Try

                        ' Free percentage, keyed FREESTORAGEPERCENT.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = FreeSizePercent
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "FREESTORAGEPERCENT"
                            dataitem.Description = "Free Storage in Percent"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = FreeSizePercent
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "%"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try
                    Try

                        ' Used bytes, keyed USEDSTORAGE.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = usedsize
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "USEDSTORAGE"
                            dataitem.Description = "Used Storage in Bytes"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = usedsize
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "Bytes"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try

                    Try

                        ' Used percentage, keyed USEDSTORAGEPERCENT.
                        Dim dataobj = PelbeVel.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")
                        If Not IsNothing(dataobj) Then
                            dataobj.Val = pctusedsize
                            dataobj.DateTimeUTC = StatTime

                        Else
                            Dim dataitem As New PelbeVel.DataBucket
                            dataitem.Key = "USEDSTORAGEPERCENT"
                            dataitem.Description = "Used Storage in Percent"
                            dataitem.MonType = PelbeVel.MonitorType.STORAGEMONITOR
                            dataitem.Val = pctusedsize
                            dataitem.DateTimeUTC = StatTime
                            dataitem.Legend = "%"
                            snmpconf.DataBuckets.Add(dataitem)
                        End If
                    Catch ex As Exception

                    End Try
                    ' Status 1 marks a good reading, and LastValue carries the used percentage, as
                    ' in the other storage variant.
                    snmpconf.Status = 1
                    snmpconf.StatusText = resp.StatusText
                    snmpconf.LastValue = pctusedsize
                    snmpconf.LastTextValue = "Used " & pctusedsize & "% - Free " & CalcBytesShortSizeDescr(freesize) & " of " & CalcBytesShortSizeDescr(totsize)
                    snmpconf.LastValue = pctusedsize

                    Dim idx As Integer = 0
                    ' Alert actions for both storage variants share the "STORAGEMONITOR_" prefix
                    ' plus the monitor ID.
                    idx = LogMessageEventCollection.Find("STORAGEMONITOR_" & snmpconf.MonitorID)
                    If idx >= 0 Then

                        Dim eventAction As New PelbeVel.mLogMessageEventAction
                        eventAction = LogMessageEventCollection.Item(idx)
                        ' The threshold is tested against free bytes, and the returned
                        ' configuration replaces snmpconf before it is saved.
                        snmpconf = checkSystemMonitorThreshold(snmpconf, freesize, DeviceConfiguration, StatTime, eventAction)
                    Else

                    End If


                    ' Persists the completed status for this poll.
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                Else
                    If resp.Status = False Then

                        RaiseEvent WriteToErrorLog("SNMPStatistics - Storage", "Error : " & resp.StatusText)
                        ' The device reported a failure. A zero-size row with 100 in the last slot
                        ' records it, and the status is set to 0.
                        ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(GetDateTime, mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
                        snmpconf.Status = 0
                        snmpconf.StatusText = resp.StatusText
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                End If
            Else
                ' Without a reply object, only the error log and the status are updated.
                RaiseEvent WriteToErrorLog("SNMPStatistics - Storage ", "No data retrieved")
                snmpconf.Status = 0
                snmpconf.StatusText = "No data retrieved"
                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
            End If
        Catch ex As Exception
            RaiseEvent WriteToErrorLog("SNMPStatistics - Storage", "Error : " & ex.Message)
            ' The timestamp is rebuilt here because GetDateTime was declared inside the Try block.
            ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(DateToUtc(DateTime.Now.Month, DateTime.Now.Day, DateTime.Now.ToLongTimeString, DateTime.Now.Year), mdDefaults.INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
            snmpconf.Status = 0
            snmpconf.StatusText = ex.Message
            ' The summary text is cleared so the failed monitor does not show the previous usage.
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

End Class
