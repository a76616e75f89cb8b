' Monitors a virtualization host that is linked to this device through the virtual-infrastructure
' registry. Three routines each resolve the host record from DeviceID and then read memory,
' datastore or hardware-health figures through the shared infrastructure connections. Each routine
' writes its readings to statistics or monitor-data tables and upserts keyed DataBucket entries on
' the passed monitor configuration. It then sets Status, StatusText and the last values, runs a
' threshold check when a matching event action is registered, and persists the monitor status.
' Missing data or exceptions mostly end in an Unknown status, though a missing host mapping leaves
' everything untouched. A fourth function returns host uptime for other monitors without storing
' it.
Imports PelbeVel
Imports PelbeVel.mdSyslogFunctions
Imports ObtaVia.mdDefaults

Partial Public Class SyslogHost

#Region "Monitoring - Virtualization "

    '***************************************************************************************************************************************************
    ' Monitor VMware Virtual Host Memory
    '***************************************************************************************************************************************************
    Public Sub MonitorVMware_Host_Memory(snmpconf As SNMPMonitorConfiguration, StatTime As Int64)
        ' All readings are Int64, so byte counts above 2 GB fit, and the percentages are held as
        ' whole numbers.
        Dim FreeMemory As Int64 = 0

        Dim MemoryTotal As Int64 = 0

        Dim MemoryActive As Int64 = 0

        Dim FreeMemoryPercent As Int64 = 0
        Dim UsedMEMORYPercent As Int64 = 0

        Try
            Dim vminfra As vmInfrastructureHost
            Dim vmsys As vmHost
            Dim meminfo As MemoryData

            ' Resolves the infrastructure mapping for the device this SyslogHost instance
            ' represents. A Nothing result skips the whole body, so snmpconf and the database are
            ' left unchanged for this cycle.
            vminfra = vmInfrastructure.vmGetVirtualInfrastructureHostByDeviceID(DeviceID)
            If IsNothing(vminfra) = False Then
                If IsNothing(vminfra) = False Then

                    ' The host record is only tested for existence and its fields are not read. A
                    ' missing host still routes to the Unknown branch below instead of querying
                    ' memory.
                    vmsys = VirtualInfrastructureConnections.vmInfrastructure_getvmHostByInstanceUUID(vminfra.vmInfrastructureID, vminfra.vmInstanceUUID)
                    If IsNothing(vmsys) = False Then

                        ' Memory figures are looked up by the same infrastructure ID and instance
                        ' UUID pair as the host.
                        meminfo = VirtualInfrastructureConnections.vmInfrastructure_getvmHostMemoryPerfByInstanceUUID(vminfra.vmInfrastructureID, vminfra.vmInstanceUUID)

                        If IsNothing(meminfo) = False Then

                            FreeMemory = meminfo.freememory

                            MemoryTotal = meminfo.totalmemory
                            ' The used figure is treated as active memory. The free value in the
                            ' statistics table and LastmemFreeVal is derived as total minus used,
                            ' while the buckets and status text use meminfo.freememory.
                            MemoryActive = meminfo.usedmemory

                            FreeMemoryPercent = meminfo.freememoryPercent
                            UsedMEMORYPercent = meminfo.usedmemoryPercent

                            ' Stores used bytes and total minus used. For example, a total of 16
                            ' GB with 6 GB used writes 6 GB used and 10 GB free, whatever
                            ' freememory reports.
                            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), MemoryActive, MemoryTotal - MemoryActive, 0)
                            'Add Counters for Databuckets
                            Try
                                ' Each bucket block upserts by key. An existing bucket keeps its
                                ' description and legend and only gets a new value and timestamp,
                                ' while a missing one is created with full metadata. Each block
                                ' has its own empty Catch, so a failure on one key does not stop
                                ' the others or the status update.
                                Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZEMEMORY")
                                If IsNothing(existdb) = False Then
                                    existdb.Val = MemoryTotal
                                    existdb.DateTimeUTC = StatTime
                                Else
                                    ' New buckets are appended to the configuration's list, so the
                                    ' next cycle finds them by key and takes the update path.
                                    Dim databucket As New DataBucket
                                    databucket.Key = "TOTALSIZEMEMORY"
                                    databucket.Description = "Total Memory size in Bytes"
                                    databucket.MonType = MonitorType.ResourceMemory
                                    databucket.Val = MemoryTotal
                                    databucket.DateTimeUTC = StatTime
                                    databucket.Legend = "Bytes"
                                    snmpconf.DataBuckets.Add(databucket)
                                End If
                            Catch
                            End Try
                            ' Free bytes come straight from the performance record, not from total
                            ' minus used.
                            Try
                                Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORY")
                                If IsNothing(existdb) = False Then
                                    existdb.Val = FreeMemory
                                    existdb.DateTimeUTC = StatTime
                                Else
                                    Dim databucket As New DataBucket
                                    databucket.Key = "FREEMEMORY"
                                    databucket.Description = "Free Memory in Bytes"
                                    databucket.MonType = MonitorType.ResourceMemory
                                    databucket.Val = FreeMemory
                                    databucket.DateTimeUTC = StatTime
                                    databucket.Legend = "Bytes"
                                    snmpconf.DataBuckets.Add(databucket)
                                End If
                            Catch
                            End Try

                            ' The percent is taken as reported by the performance record and is
                            ' not recomputed from the byte counts.
                            Try
                                Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREEMEMORYPERCENT")
                                If IsNothing(existdb) = False Then
                                    existdb.Val = FreeMemoryPercent
                                    existdb.DateTimeUTC = StatTime
                                Else
                                    Dim databucket As New DataBucket
                                    databucket.Key = "FREEMEMORYPERCENT"
                                    databucket.Description = "Free Memory in Percent"
                                    databucket.MonType = MonitorType.ResourceMemory
                                    databucket.Val = FreeMemoryPercent
                                    databucket.DateTimeUTC = StatTime
                                    databucket.Legend = "%"
                                    snmpconf.DataBuckets.Add(databucket)
                                End If
                            Catch
                            End Try

                            'used memory
                            Try
                                ' This bucket holds the same used value that was written to the
                                ' statistics table.
                                Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORY")
                                If IsNothing(existdb) = False Then
                                    existdb.Val = MemoryActive
                                    existdb.DateTimeUTC = StatTime
                                Else
                                    Dim databucket As New DataBucket
                                    databucket.Key = "USEDMEMORY"
                                    databucket.Description = "Used Memory in Bytes"
                                    databucket.MonType = MonitorType.ResourceMemory
                                    databucket.Val = MemoryActive
                                    databucket.DateTimeUTC = StatTime
                                    databucket.Legend = "Bytes"
                                    snmpconf.DataBuckets.Add(databucket)
                                End If
                            Catch
                            End Try

                            ' The used percent is also taken as reported, so free and used percent
                            ' need not be recomputed to sum to 100 here.
                            Try
                                Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDMEMORYPERCENT")
                                If IsNothing(existdb) = False Then
                                    existdb.Val = UsedMEMORYPercent
                                    existdb.DateTimeUTC = StatTime
                                Else
                                    Dim databucket As New DataBucket
                                    databucket.Key = "USEDMEMORYPERCENT"
                                    databucket.Description = "Used Memory in Percent"
                                    databucket.MonType = MonitorType.ResourceMemory
                                    databucket.Val = UsedMEMORYPercent
                                    databucket.DateTimeUTC = StatTime
                                    databucket.Legend = "%"
                                    snmpconf.DataBuckets.Add(databucket)
                                End If
                            Catch
                            End Try

                            ' OK is set before the threshold check so that
                            ' checkSystemMonitorThreshold can change it. The configuration it
                            ' returns then replaces snmpconf.
                            snmpconf.Status = MonitorStatus.OK
                            snmpconf.StatusText = "OK"

                            ' LastValue is free bytes, and the text block below assigns the same
                            ' value again in both branches.
                            snmpconf.LastValue = FreeMemory

                            ' Free is clamped to zero when used exceeds total, so no negative
                            ' value is stored. For example, a total of 8 GB with 9 GB used gives
                            ' 0, and a total of 8 GB with 3 GB used gives 5 GB.
                            If MemoryTotal = 0 And MemoryActive = 0 Then
                                DeviceConfiguration.LastmemFreeVal = 0
                            ElseIf MemoryTotal < MemoryActive Then
                                DeviceConfiguration.LastmemFreeVal = 0
                            Else
                                DeviceConfiguration.LastmemFreeVal = MemoryTotal - MemoryActive
                            End If

                            ' Used is stored as reported, without the clamp applied to free.
                            DeviceConfiguration.LastmemUsedVal = MemoryActive

                            ' Picks the unit from free memory in MiB: above 999 it shows GB,
                            ' otherwise MB. For example, 2,147,483,648 bytes is 2048 MiB and shows
                            ' 2.00 GB, while 524,288,000 bytes is 500 MiB and shows 500.00 MB. The
                            ' total's unit is chosen separately by CalcBytesShortSizeDescr.
                            Try
                                ' 29-10-2015
                                ' Free Memory and memory total size
                                ' Adjust Memory value to change Unit from GB to MB if < 1024MB
                                If (FreeMemory / 1024) / 1024 > 999 Then
                                    ' The / operator divides in floating point, so fractions
                                    ' survive and ToString keeps two decimals.
                                    Dim FreeMemGB = (FreeMemory / 1024) / 1024 / 1024
                                    snmpconf.LastTextValue = "Used " & UsedMEMORYPercent & "% - Free " & FreeMemGB.ToString("0.00") & " GB of " & CalcBytesShortSizeDescr(MemoryTotal)
                                    snmpconf.LastValue = FreeMemory
                                Else
                                    Dim FreeMemMB = (FreeMemory / 1024) / 1024
                                    snmpconf.LastTextValue = "Used " & UsedMEMORYPercent & "% - Free " & FreeMemMB.ToString("0.00") & " MB of " & CalcBytesShortSizeDescr(MemoryTotal)
                                    snmpconf.LastValue = FreeMemory
                                End If
                            Catch ex As Exception
                                ' A formatting failure is only logged. The threshold check and
                                ' status update below still run.
                                RaiseEvent WriteToErrorLog("SNMPStatistics - MonitorVMware_Host_Memory - calculate percentused and MB/GB " & IPAddress & " ", ex.Message)
                            End Try


                            Dim eindex As Integer = 0


                            ' Find returns a negative index when no event action is registered
                            ' under MEMORYMONITOR_ plus the monitor ID. In that case no threshold
                            ' check runs and the status stays OK.
                            eindex = LogMessageEventCollection.Find("MEMORYMONITOR_" & snmpconf.MonitorID)
                            If eindex >= 0 Then
                                Dim EventActionObj As New mLogMessageEventAction
                                EventActionObj = LogMessageEventCollection.Item(eindex)
                                ' Free bytes, not a percent, are the value checked against the
                                ' threshold.
                                snmpconf = checkSystemMonitorThreshold(snmpconf, FreeMemory, DeviceConfiguration, StatTime, EventActionObj)
                            End If

                            ' Persists the final status, including any change the threshold check
                            ' made.
                            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Else
                            ' Without memory data, a zeroed statistics row is still written for
                            ' StatTime, and the status becomes Unknown with empty text.
                            ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)
                            snmpconf.Status = MonitorStatus.Unknown
                            snmpconf.StatusText = ""
                            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                            Exit Sub
                        End If
                    Else
                        ' A host missing from the infrastructure is handled the same way as
                        ' missing memory data.
                        ServerDBlog.WriteDataDeviceMemUsageStatisticsToDB(StatTime, INET_ATON(IPAddress), 0, 0, 0)
                        snmpconf.Status = MonitorStatus.Unknown
                        snmpconf.StatusText = ""
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception from the lookups or database writes lands here. LastTextValue is
            ' cleared so that earlier text does not remain beside the Unknown status.
            RaiseEvent WriteToErrorLog("Error in MonitorVMware_Host_Memory", ex.Message)
            snmpconf.Status = MonitorStatus.Unknown
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    '***************************************************************************************************************************************************
    ' Monitor VMware Virtual Host Storage
    '***************************************************************************************************************************************************
    Public Sub MonitorVMware_Host_Storage(snmpconf As SNMPMonitorConfiguration, StatTime As Int64)

        Try
            Dim vminfra As vmInfrastructureHost
            Dim vmstorage As StorageData

            ' Datastores are not reached through the host record. The datastore ID comes from the
            ' monitor's OID field and is scoped by the infrastructure ID.
            vminfra = vmInfrastructure.vmGetVirtualInfrastructureHostByDeviceID(DeviceID)
            If IsNothing(vminfra) = False Then
                If IsNothing(vminfra) = False Then

                    vmstorage = VirtualInfrastructureConnections.vmInfrastructure_getvmDatastoreByDatastoreID(vminfra.vmInfrastructureID, snmpconf.OID)
                Else
                    ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime, INET_ATON(DeviceConfiguration.IPAddress), snmpconf.MonitorID, 0, 0, 0, 0, 0, 100)
                    snmpconf.Status = MonitorStatus.Unknown
                    snmpconf.StatusText = ""
                    ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Exit Sub
                End If

                ' When the datastore lookup returns Nothing, neither branch below runs. No
                ' statistics are written and the status keeps its previous value.
                If IsNothing(vmstorage) = False Then
                    If Not IsNothing(vmstorage) > 0 Then
                        Dim totalstorage As Int64
                        Dim usedstorage As Int64
                        Dim freestorage As Int64
                        Dim pusedstorage As Int64
                        Dim pfreestorage As Int64

                        freestorage = vmstorage.freestorage
                        totalstorage = vmstorage.totalstorage
                        usedstorage = vmstorage.usedstorage
                        ' Both percentages use floating-point division and are then converted to
                        ' Int64 with rounding to the nearest whole number, ties to even. For
                        ' example, 1 of 3 gives 33.33 and becomes 33, and 1 of 8 gives 12.5 and
                        ' becomes 12. A zero total makes the quotient non-finite, the conversion
                        ' throws, and the outer Catch sets Unknown.
                        pusedstorage = (usedstorage / totalstorage) * 100
                        pfreestorage = (freestorage / totalstorage) * 100

                        ' The argument order is total, used, free, then free percent before used
                        ' percent.
                        ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime,
                                                                                          INET_ATON(DeviceConfiguration.IPAddress),
                                                                                          snmpconf.MonitorID,
                                                                                          totalstorage, usedstorage, freestorage, pfreestorage, pusedstorage, 0)

                        'Add Counters for Databuckets
                        Try
                            ' Uses the same upsert pattern as the memory buckets, tagged as
                            ' ResourceStorage.
                            Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "TOTALSIZESTORAGE")
                            If IsNothing(existdb) = False Then
                                existdb.Val = totalstorage
                                existdb.DateTimeUTC = StatTime
                            Else
                                Dim databucket As New DataBucket
                                databucket.Key = "TOTALSIZESTORAGE"
                                databucket.Description = "Total Storage size in Bytes"
                                databucket.MonType = MonitorType.ResourceStorage
                                databucket.Val = totalstorage
                                databucket.DateTimeUTC = StatTime
                                databucket.Legend = "Bytes"
                                snmpconf.DataBuckets.Add(databucket)
                            End If
                        Catch
                        End Try
                        ' Free bytes come directly from the datastore record.
                        Try
                            Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGE")
                            If IsNothing(existdb) = False Then
                                existdb.Val = freestorage
                                existdb.DateTimeUTC = StatTime
                            Else
                                Dim databucket As New DataBucket
                                databucket.Key = "FREESTORAGE"
                                databucket.Description = "Free Storage in Bytes"
                                databucket.MonType = MonitorType.ResourceStorage
                                databucket.Val = freestorage
                                databucket.DateTimeUTC = StatTime
                                databucket.Legend = "Bytes"
                                snmpconf.DataBuckets.Add(databucket)
                            End If
                        Catch
                        End Try

                        ' Holds the rounded free percent computed above.
                        Try
                            Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "FREESTORAGEPERCENT")
                            If IsNothing(existdb) = False Then
                                existdb.Val = pfreestorage
                                existdb.DateTimeUTC = StatTime
                            Else
                                Dim databucket As New DataBucket
                                databucket.Key = "FREESTORAGEPERCENT"
                                databucket.Description = "Free Storage in Percent"
                                databucket.MonType = MonitorType.ResourceStorage
                                databucket.Val = pfreestorage
                                databucket.DateTimeUTC = StatTime
                                databucket.Legend = "%"
                                snmpconf.DataBuckets.Add(databucket)
                            End If
                        Catch
                        End Try

                        ' Used bytes come directly from the datastore record, not from total minus
                        ' free.
                        Try
                            Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGE")
                            If IsNothing(existdb) = False Then
                                existdb.Val = usedstorage
                                existdb.DateTimeUTC = StatTime
                            Else
                                Dim databucket As New DataBucket
                                databucket.Key = "USEDSTORAGE"
                                databucket.Description = "Used Storage in Bytes"
                                databucket.MonType = MonitorType.ResourceStorage
                                databucket.Val = usedstorage
                                databucket.DateTimeUTC = StatTime
                                databucket.Legend = "Bytes"
                                snmpconf.DataBuckets.Add(databucket)
                            End If
                        Catch
                        End Try

                        ' Holds the rounded used percent computed above.
                        Try
                            Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "USEDSTORAGEPERCENT")
                            If IsNothing(existdb) = False Then
                                existdb.Val = pusedstorage
                                existdb.DateTimeUTC = StatTime
                            Else
                                Dim databucket As New DataBucket
                                databucket.Key = "USEDSTORAGEPERCENT"
                                databucket.Description = "Used Storage in Percent"
                                databucket.MonType = MonitorType.ResourceStorage
                                databucket.Val = pusedstorage
                                databucket.DateTimeUTC = StatTime
                                databucket.Legend = "%"
                                snmpconf.DataBuckets.Add(databucket)
                            End If
                        Catch
                        End Try

                        ' OK is set before the threshold check so that the check can change it.
                        snmpconf.Status = MonitorStatus.OK
                        snmpconf.StatusText = "OK"
                        '        change 29-10-2015
                        snmpconf.LastTextValue = "Used " & pusedstorage & "% - Free " & CalcBytesShortSizeDescr(freestorage) & " of " & CalcBytesShortSizeDescr(totalstorage)
                        ' Unlike the memory monitor, LastValue here is the used percent, while the
                        ' threshold check below receives free bytes.
                        snmpconf.LastValue = pusedstorage

                        Dim eindex As Integer = 0


                        ' The event action is keyed by STORAGEMONITOR_ plus the monitor ID, and a
                        ' negative index skips the check.
                        eindex = LogMessageEventCollection.Find("STORAGEMONITOR_" & snmpconf.MonitorID)
                        If eindex >= 0 Then
                            Dim EventActionObj As New mLogMessageEventAction
                            EventActionObj = LogMessageEventCollection.Item(eindex)
                            snmpconf = checkSystemMonitorThreshold(snmpconf, freestorage, DeviceConfiguration, StatTime, EventActionObj)
                        End If

                        ' Persists the status after any threshold change.
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    Else
                        ' A zeroed storage row is written for this monitor with a fixed status
                        ' message.
                        ServerDBlog.WriteDataDeviceStorageUsageStatisticsToDB(StatTime,
                                                                                          INET_ATON(DeviceConfiguration.IPAddress),
                                                                                          snmpconf.MonitorID,
                                                                                          0, 0, 0, 0, 0, 100)
                        snmpconf.Status = MonitorStatus.Unknown
                        snmpconf.StatusText = "No VMware Agent Instance"
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                End If
            End If
        Catch ex As Exception
            ' The error text names the device by converting snmpconf.Device with INET_NTOA,
            ' whereas the writes above use DeviceConfiguration.IPAddress.
            RaiseEvent WriteToErrorLog("Error in MonitorVMware_Storage on " & INET_NTOA(snmpconf.Device), ex.Message)
            snmpconf.Status = MonitorStatus.Unknown
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    '***************************************************************************************************************************************************
    ' Monitor VMware Virtual Host Hardware Health Status - Green [Passes] - Yellow [Warning] - Red [Fails]
    '***************************************************************************************************************************************************
    Public Sub MonitorVMware_Host_HardwareHealthStatus(snmpconf As SNMPMonitorConfiguration, StatTime As Int64)
        Try
            Dim vminfra As vmInfrastructureHost
            Dim vmsys As vmHost
            Dim status As VMActionResult

            vminfra = vmInfrastructure.vmGetVirtualInfrastructureHostByDeviceID(DeviceID)
            If IsNothing(vminfra) = False Then
                If IsNothing(vminfra) = False Then
                    vmsys = VirtualInfrastructureConnections.vmInfrastructure_getvmHostByInstanceUUID(vminfra.vmInfrastructureID, vminfra.vmInstanceUUID)
                    If IsNothing(vmsys) = False Then
                        ' Health is fetched by the same infrastructure ID and instance UUID. The
                        ' result carries a success flag, a status text and a DataString of counts.
                        status = VirtualInfrastructureConnections.vmInfrastructure_getvmHostHardwareHealthByHostUUID(vminfra.vmInfrastructureID, vminfra.vmInstanceUUID)

                        If IsNothing(status) = False Then
                            ' A False flag means the call did not succeed. Its StatusText is then
                            ' recorded and becomes the monitor's text.
                            If status.Status = True Then
                                Dim greens As Integer = 0, yellows As Integer = 0, reds As Integer = 0, failuretypes As Integer = 0

                                Dim healthColour As String = ""

                                If IsNothing(status.DataString) = False Then
                                    ' Elements 0 to 3 of DataString are read as the green, yellow,
                                    ' red and failure-type counts. Fewer than four elements, or
                                    ' text that CInt cannot convert, throws into the outer Catch.
                                    ' A Nothing DataString leaves every count at zero, so no
                                    ' branch below matches. Then no monitor data row is written,
                                    ' healthColour stays empty, and the status is still set to OK.
                                    greens = CInt(status.DataString(0))
                                    yellows = CInt(status.DataString(1))
                                    reds = CInt(status.DataString(2))
                                    failuretypes = CInt(status.DataString(3))
                                End If

                                ' Branch order sets priority: all green, then any red, then
                                ' yellow, then failure types. For example, counts 5,2,0,0 give
                                ' Yellow (2), counts 5,2,1,0 give Red (0), and counts 3,0,0,1 fail
                                ' the green test and give Unknown (3).
                                If greens > 0 And yellows = 0 And reds = 0 And failuretypes = 0 Then
                                    healthColour = "Green"
                                    snmpconf.LastValue = 1
                                    snmpconf.LastTextValue = healthColour
                                    ' Each matched case adds one monitor data row with the numeric
                                    ' code and the colour text.
                                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, snmpconf.LastValue, healthColour, 100, 0)
                                ElseIf reds > 0 Then
                                    healthColour = "Red"
                                    snmpconf.LastValue = 0
                                    snmpconf.LastTextValue = healthColour
                                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, snmpconf.LastValue, healthColour, 100, 0)
                                ElseIf yellows > 0 And reds = 0 Then
                                    healthColour = "Yellow"
                                    snmpconf.LastValue = 2
                                    snmpconf.LastTextValue = healthColour
                                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, snmpconf.LastValue, healthColour, 100, 0)
                                ElseIf failuretypes > 0 Then
                                    healthColour = "Unknown"
                                    snmpconf.LastValue = 3
                                    snmpconf.LastTextValue = healthColour
                                    ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, snmpconf.LastValue, healthColour, 100, 0)
                                End If


                                'Add Counters for Databuckets
                                Try
                                    ' Unlike the resource buckets, the value is 1 on both paths.
                                    ' The colour is carried in TextVal on the update path.
                                    Dim existdb As DataBucket = DataBucketKeyExist(snmpconf.DataBuckets, "VMHOSTHARDWAREHEALTHSTATUS")
                                    If IsNothing(existdb) = False Then
                                        existdb.Val = 1
                                        existdb.DateTimeUTC = StatTime
                                        existdb.TextVal = healthColour
                                    Else
                                        Dim databucket As New DataBucket
                                        databucket.Key = "VMHOSTHARDWAREHEALTHSTATUS"
                                        databucket.Description = "Hardware Health Status"
                                        databucket.MonType = MonitorType.Thresholdbased300
                                        databucket.Val = 1
                                        databucket.DateTimeUTC = StatTime
                                        databucket.Legend = "Status"
                                        snmpconf.DataBuckets.Add(databucket)
                                    End If
                                Catch
                                End Try

                                ' OK is set before the string threshold check so that the check
                                ' can change it.
                                snmpconf.Status = MonitorStatus.OK
                                snmpconf.StatusText = "OK"

                                Dim eindex As Integer = 0


                                ' This monitor uses a string threshold. It compares the colour
                                ' word in healthColour, not a number.
                                eindex = LogMessageEventCollection.Find("VMHOSTHARDWAREHEALTHSTATUS_" & snmpconf.MonitorID)
                                If eindex >= 0 Then
                                    Dim EventActionObj As New mLogMessageEventAction
                                    EventActionObj = LogMessageEventCollection.Item(eindex)
                                    ' The returned configuration replaces snmpconf before it is
                                    ' persisted below.
                                    snmpconf = checkStringBasedMonitorThreshold(snmpconf, healthColour, DeviceConfiguration, StatTime, EventActionObj)
                                End If

                                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                            Else
                                ' When the call fails, a data row is still written with value 0
                                ' and the call's own message.
                                ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 0, status.StatusText, 100, 0)
                                snmpconf.Status = MonitorStatus.Unknown
                                snmpconf.StatusText = status.StatusText
                                ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                                Exit Sub
                            End If
                        Else
                            ' For a Nothing result, the data row and the status text carry a fixed
                            ' message, and the last values are reset to empty and zero.
                            ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 0, "Could not retrieve status from VMware Host", 100, 0)
                            snmpconf.Status = MonitorStatus.Unknown
                            snmpconf.StatusText = "Could not retrieve status from VMware Host"
                            snmpconf.LastTextValue = ""
                            snmpconf.LastValue = 0
                            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                            Exit Sub
                        End If
                    Else
                        ' A host missing from the infrastructure gets the same handling with a
                        ' different message. Nothing follows in the method, so it ends here.
                        ServerDBlog.SNMP_AddMonitorData(INET_ATON(IPAddress), StatTime, snmpconf.MonitorID, 0, "Could not retrieve data from Virtual Infrastructure", 100, 0)
                        snmpconf.Status = MonitorStatus.Unknown
                        snmpconf.StatusText = "Could not retrieve data from Virtual Infrastructure"
                        snmpconf.LastTextValue = ""
                        snmpconf.LastValue = 0
                        ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Unlike the branches above, no monitor data row is written on an exception. Only the
            ' status is updated.
            RaiseEvent WriteToErrorLog("Error in MonitorVMware_Host_HardwareHealthStatus ", ex.Message)
            snmpconf.Status = MonitorStatus.Unknown
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            ServerDBlog.SNMP_UpdateMonitorStatus(snmpconf)
        End Try

    End Sub

    '***************************************************************************************************************************************************
    ' Monitor VMware Virtual Host System Uptime - Used for other monitors - not Stored
    '***************************************************************************************************************************************************
    Public Function MonitorVMware_Host_SysUptime() As Int64
        ' Zero is returned when there is no mapping, when there is no host record, and when an
        ' exception occurs. Callers cannot tell these cases from a real uptime of zero.
        Dim Uptime As Int64 = 0
        Try
            Dim vminfra As vmInfrastructureHost
            Dim vmsys As vmHost


            vminfra = vmInfrastructure.vmGetVirtualInfrastructureHostByDeviceID(DeviceID)
            If IsNothing(vminfra) = False Then
                If IsNothing(vminfra) = False Then

                    vmsys = VirtualInfrastructureConnections.vmInfrastructure_getvmHostByInstanceUUID(vminfra.vmInfrastructureID, vminfra.vmInstanceUUID)
                    If IsNothing(vmsys) = False Then
                        ' The uptime is returned as the infrastructure call gives it, with no unit
                        ' conversion.
                        Uptime = VirtualInfrastructureConnections.vmInfrastructure_getvmHostSysUptimeByHostUUID(vminfra.vmInfrastructureID, vminfra.vmInstanceUUID)
                        Return Uptime
                    End If
                End If
            End If
            Return Uptime
        Catch ex As Exception
            ' The exception is logged through the event and swallowed, so callers still receive a
            ' number.
            RaiseEvent WriteToErrorLog("Error in MonitorVMware_Host_SysUptime ", ex.Message)
            Return Uptime
        End Try

    End Function

#End Region

End Class
