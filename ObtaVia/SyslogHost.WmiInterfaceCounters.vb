' Turns periodic interface counter readings into per-interval traffic rows for one device, and
' sends SNMP sets through a network agent. The WMI and SNMP save paths find an interface entry in
' snmpInterfaces and compare the new cumulative counters with the old* baselines kept on that
' entry. Each call then stores the new readings as the next baseline and queues one DbQueueData
' row through ServerDBlog.PutToDBQueue. The first sample for an interface only sets baselines, so
' real values appear from the second call on, and a failed sample clears the octet baselines so
' counting starts over. Helpers compute counter deltas across 32-bit and 64-bit wrap, fetch the
' interface list either through a network agent or by direct SNMP, and write ifAlias or
' ifAdminStatus through the agent.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports PelbeVel
Imports PelbeVel.CLS_General
Imports PelbeVel.Main_General
Imports PelbeVel.LitedbDataStore
Imports System.ServiceProcess
Imports System.Timers
Imports FGSchedule
Imports System.Runtime.InteropServices
Imports PelbeVel.CLS_CustomMessage
Imports NSWMI
Imports NSslackClient
Imports System.Management.Automation
Imports NSSnmpInfo
Imports System.DirectoryServices.Protocols
Imports NSMSTeams
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports NeoSecTransfer
Imports edtFTPnet

Partial Public Class SyslogHost

#Region "Declarations"

#End Region

#Region "SNMP_MIBS_functions"


    ''' <summary>
    ''' Converts one WMI sample of cumulative interface counters into a per-interval statistics row
    ''' and makes this sample the next baseline. It uses the snmpInterfaces entry whose IfInterface
    ''' and InterfaceType both match, and only when exactly one matches. There are three outcomes: a
    ''' baseline exists and time has moved on, so real values are queued; a baseline exists but the
    ''' sample failed, so a zero row with loss 100 is queued and the entry is reset; or no baseline
    ''' exists, so the readings are stored and a zero row is queued.
    ''' </summary>
    Public Sub saveWMIInOutAllCounters(timecollected As Date, ipaddress As String, IfInterface As Integer, Timestamp_Sys100NS As Double, Timestamp_PerfTime As Double, Frequency_PerfTime As Double, Frequency_Sys100NS As Double,
                                       IfInOctets As Double,
                                       IfOutOctets As Double,
                                       IfInUcastPkts As Double,
                                       IfInNUcastPkts As Double,
                                       IfInDiscards As Double,
                                       IfInErrors As Double,
                                       IfInUnknownProtos As Double,
                                       IfOutUcastPkts As Double,
                                       IfOutNUcastPkts As Double,
                                       IfOutDiscards As Double,
                                       IfOutErrors As Double,
                                       IfOutQLen As Double, Failed As Boolean,
                                       ifAdminStatus As Integer,
                                       ifOperStatus As Integer,
                                       ifLastChange As String,
                                       StatusText As String, IfSpeed As Double, InterfaceType As Integer)


        Dim dbdata As DbQueueData
        Dim dSNMPInterfaceV As SNMP_InterfaceTraffic
        Try
            Dim ifInBytes As Long = 0
            Dim ifOutBytes As Long = 0
            Dim valInOctets As Long = 0
            Dim valOutOctets As Long = 0
            Dim valInUcastPkts As Long = 0
            Dim valInNUcastPkts As Long = 0
            Dim valInDiscards As Long = 0
            Dim valInErrors As Long = 0
            Dim valInUnknownProtos As Long = 0
            Dim valOutUcastPkts As Long = 0
            Dim valOutNUcastPkts As Long = 0
            Dim valOutDiscards As Long = 0
            Dim valOutErrors As Long = 0
            Dim valOutQLen As Long = 0
            Dim ifAdmin As Integer = 0
            Dim ifOper As Integer = 0
            Dim LastChange As String = ""
            Dim speed As Long = 0
            Dim ifTimeNow As Long = 0
            Dim ifTimeDiff As Long = 0

            ' Truncated to Long so it can be compared with and stored in timelast, which holds the
            ' previous sample's performance timestamp.
            ifTimeNow = CLng(Timestamp_PerfTime)

            'I HAD TO STORE PERFTIME PROPERTY BUT IT IS LONG CONVERTED SOME TIME IN VERY BINGE NUMBERS
            'INSTEAD OF COMPARING TO EACH OTHER IF THE NEW BIGGER THAN THE OLD IT WAS AUTOMATIC FALSE AND PERFORMED WRONG IN CALCULATING VALUE
            'SO FOR THAT REASON WE WILL HAVE ONLY LONG FOR TIME NOW THE COMPARISON

            Dim query As IEnumerable(Of SNMP_InterfaceTraffic) = From i As SNMP_InterfaceTraffic In snmpInterfaces Where i.IfInterface = IfInterface AndAlso i.InterfaceType = InterfaceType
            ' ToList runs the query once, so the match count can be checked before anything is
            ' indexed.
            Dim matchingInterfaces As List(Of SNMP_InterfaceTraffic) = query.Select(Function(i) i).ToList()


            ' Zero matches or duplicate matches skip the whole method, including the status
            ' update, and nothing is logged.
            If Not IsNothing(matchingInterfaces) And matchingInterfaces.Count = 1 Then

                dSNMPInterfaceV = New SNMP_InterfaceTraffic
                ' The object created on the line above is replaced at once; all baseline reads and
                ' writes below go through this matched entry.
                dSNMPInterfaceV = matchingInterfaces(0)

                ' RunFirstTime False means an earlier sample already set the baselines and
                ' timelast, so rates can be computed.
                If (dSNMPInterfaceV.RunFirstTime = False) Then
                    Try
                        ' The elapsed time is the divisor in every rate below. A timestamp that
                        ' has not moved past timelast would make it zero or negative, so such a
                        ' sample is handled as failed.
                        If ifTimeNow > dSNMPInterfaceV.timelast Then
                        Else
                            Failed = True
                        End If
                    Catch ex As Exception
                        Failed = True
                    End Try
                    If Failed = False Then
                        ' A baseline of 0 means there is no usable previous reading, either
                        ' because it is the first sample or because a failure reset it.
                        If dSNMPInterfaceV.oldIfInOctets > 0 Then

                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            'TIME INSTEAD OF 300 SHOULD GO BY SQL DB MULTIPLICATION NOT BY WINDOWS TICKS, IF YOU
                            'WANT TO CHECH IF THE CALCULATION ARE CORRECT THEN MULTIPLY BY 300 THIS VALUE
                            'CAST SECONDS IN FORMULA
                            '(((((((BASE_COUNTERS.IFINOCTETS - AGGREGATION.IFINOCTETS) * 8 / 300 / INTERFACES.IFSPEED) * 100)))))
                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                            ifTimeDiff = CLng((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime)

                            ' Rate is the counter delta divided by elapsed seconds, where elapsed
                            ' = (PerfTime now − timelast) / Frequency_PerfTime. Example: frequency
                            ' 1,000,000, timelast 1,000,000,000 and now 1,300,000,000 give 300 s;
                            ' old 1,000,000 and new 4,000,000 give 3,000,000 / 300 = 10,000 bytes
                            ' per second. A lower reading uses the absolute difference, and an
                            ' equal reading leaves the rate at 0.
                            If IfInOctets > dSNMPInterfaceV.oldIfInOctets Then
                                valInOctets = CLng((IfInOctets - dSNMPInterfaceV.oldIfInOctets) / ((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime))
                            ElseIf IfInOctets < dSNMPInterfaceV.oldIfInOctets Then
                                valInOctets = CLng((dSNMPInterfaceV.oldIfInOctets - IfInOctets) / ((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime))
                            End If
                            ' Bytes per second times 8 gives bits per second: 10,000 becomes
                            ' 80,000 in the example.
                            ifInBytes = valInOctets * 8
                            ' The rate times the whole elapsed seconds gives the interval's byte
                            ' count again: 10,000 × 300 = 3,000,000, apart from the rounding done
                            ' by the two CLng steps.
                            valInOctets = valInOctets * ifTimeDiff
                            dSNMPInterfaceV.oldIfInOctets = CLng(IfInOctets)
                        Else
                            ' Only the baseline is stored here, so the in bits and bytes for this
                            ' sample stay 0.
                            dSNMPInterfaceV.oldIfInOctets = CLng(IfInOctets)
                        End If



                        If dSNMPInterfaceV.oldIfOutOctets > 0 Then

                            ' Computed again on the out side, so ifTimeDiff is set even when the
                            ' in-octet baseline was 0.
                            ifTimeDiff = CLng((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime)
                            If IfOutOctets > dSNMPInterfaceV.oldIfOutOctets Then
                                valOutOctets = CLng((IfOutOctets - dSNMPInterfaceV.oldIfOutOctets) / ((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime))
                            ElseIf IfOutOctets < dSNMPInterfaceV.oldIfOutOctets Then
                                valOutOctets = CLng((dSNMPInterfaceV.oldIfOutOctets - IfOutOctets) / ((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime))
                            End If
                            ifOutBytes = valOutOctets * 8
                            valOutOctets = valOutOctets * ifTimeDiff
                            dSNMPInterfaceV.oldIfOutOctets = CLng(IfOutOctets)
                        Else
                            dSNMPInterfaceV.oldIfOutOctets = CLng(IfOutOctets)
                        End If

                        If dSNMPInterfaceV.oldIfInUcastPkts > 0 Then

                            ' Packet counters get the same per-second rate, rounded, times
                            ' ifTimeDiff; for example 3,000 packets over 300 s gives 10 × 300 =
                            ' 3,000. There is no absolute value here, so a lower reading gives a
                            ' negative result. ifTimeDiff is set only inside the octet blocks, so
                            ' if both octet baselines were 0 it is still 0 and every packet value
                            ' is 0.
                            valInUcastPkts = CLng((IfInUcastPkts - dSNMPInterfaceV.oldIfInUcastPkts) / ((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime)) * ifTimeDiff
                            dSNMPInterfaceV.oldIfInUcastPkts = CLng(IfInUcastPkts)
                        Else
                            dSNMPInterfaceV.oldIfInUcastPkts = CLng(IfInUcastPkts)
                        End If


                        If dSNMPInterfaceV.oldIfInNUcastPkts > 0 Then

                            ' Non-unicast input packets follow the same rate-times-seconds rule as
                            ' unicast.
                            valInNUcastPkts = CLng((IfInNUcastPkts - dSNMPInterfaceV.oldIfInNUcastPkts) / ((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime)) * ifTimeDiff

                            dSNMPInterfaceV.oldIfInNUcastPkts = CLng(IfInNUcastPkts)
                        Else
                            dSNMPInterfaceV.oldIfInNUcastPkts = CLng(IfInNUcastPkts)
                        End If


                        If dSNMPInterfaceV.oldIfInDiscards > 0 Then

                            ' Discards are reported as the raw cumulative reading in both
                            ' branches, not as a delta; the baseline is stored but not used in the
                            ' result.
                            valInDiscards = CLng(IfInDiscards)
                            dSNMPInterfaceV.oldIfInDiscards = CLng(IfInDiscards)
                        Else
                            valInDiscards = CLng(IfInDiscards)
                            dSNMPInterfaceV.oldIfInDiscards = CLng(IfInDiscards)
                        End If


                        If dSNMPInterfaceV.oldIfInErrors > 0 Then

                            ' Input errors follow the discard rule: the raw reading is reported
                            ' and also stored as the baseline.
                            valInErrors = CLng(IfInErrors)
                            dSNMPInterfaceV.oldIfInErrors = CLng(IfInErrors)
                        Else
                            valInErrors = CLng(IfInErrors)
                            dSNMPInterfaceV.oldIfInErrors = CLng(IfInErrors)
                        End If

                        If dSNMPInterfaceV.oldIfInUnknownProtos > 0 Then

                            ' Unknown-protocol counts are also reported raw, whether or not a
                            ' baseline exists.
                            valInUnknownProtos = CLng(IfInUnknownProtos)
                            dSNMPInterfaceV.oldIfInUnknownProtos = CLng(IfInUnknownProtos)
                        Else
                            valInUnknownProtos = CLng(IfInUnknownProtos)
                            dSNMPInterfaceV.oldIfInUnknownProtos = CLng(IfInUnknownProtos)
                        End If

                        If dSNMPInterfaceV.oldIfOutUcastPkts > 0 Then

                            ' Outgoing unicast packets use the same rounded rate times ifTimeDiff,
                            ' and can also come out negative when the reading drops.
                            valOutUcastPkts = CLng((IfOutUcastPkts - dSNMPInterfaceV.oldIfOutUcastPkts) / ((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime)) * ifTimeDiff

                            dSNMPInterfaceV.oldIfOutUcastPkts = CLng(IfOutUcastPkts)
                        Else
                            dSNMPInterfaceV.oldIfOutUcastPkts = CLng(IfOutUcastPkts)

                        End If


                        If dSNMPInterfaceV.oldIfOutNUcastPkts > 0 Then

                            ' Outgoing non-unicast packets follow the same rule as the other
                            ' packet counters.
                            valOutNUcastPkts = CLng(((IfOutNUcastPkts - dSNMPInterfaceV.oldIfOutNUcastPkts) / ((Timestamp_PerfTime - dSNMPInterfaceV.timelast) / Frequency_PerfTime))) * ifTimeDiff
                            dSNMPInterfaceV.oldIfOutNUcastPkts = CLng(IfOutNUcastPkts)
                        Else
                            dSNMPInterfaceV.oldIfOutNUcastPkts = CLng(IfOutNUcastPkts)
                        End If


                        ' Outgoing discards and errors are reported raw, with no baseline test at
                        ' all.
                        valOutDiscards = CLng(IfOutDiscards)
                        dSNMPInterfaceV.oldIfOutDiscards = CLng(IfOutDiscards)
                        valOutErrors = CLng(IfOutErrors)
                        dSNMPInterfaceV.oldIfOutErrors = CLng(IfOutErrors)

                        ' Queue length is reported only when the stored previous value was
                        ' positive, so the first non-zero reading after a zero is reported as 0.
                        If dSNMPInterfaceV.oldIfOutQlen > 0 Then

                            valOutQLen = CLng(IfOutQLen)
                            dSNMPInterfaceV.oldIfOutQlen = CLng(IfOutQLen)
                        Else
                            dSNMPInterfaceV.oldIfOutQlen = CLng(IfOutQLen)
                        End If

                        ' timelast moves forward only on this success path. The failure branch
                        ' below leaves it alone, and the baseline branch sets it on the next call.
                        dSNMPInterfaceV.timelast = CLng(Timestamp_PerfTime)

                        ' Success row: every computed value plus loss 0.
                        dbdata = New DbQueueData
                        dbdata.CreateSNMPStatistics = True
                        ' The device key comes from the ipaddress argument, and the collection
                        ' time is passed to DateToUtc as month, day, long time string and year.
                        dbdata.SNMPDevice = INET_ATON(ipaddress)
                        dbdata.SNMPTimeCollected = DateToUtc(CInt(timecollected.Month.ToString), CInt(timecollected.Day.ToString), timecollected.ToLongTimeString, timecollected.Year)
                        dbdata.SNMPInterfaceID = IfInterface
                        dbdata.SNMPIfInbps = ifInBytes
                        dbdata.SNMPIfInBytes = valInOctets
                        dbdata.SNMPIfOutbps = ifOutBytes
                        dbdata.SNMPIfOutBytes = valOutOctets
                        dbdata.SNMPIfInUcastPkts = valInUcastPkts
                        dbdata.SNMPIfInNUcastPkts = valInNUcastPkts
                        dbdata.SNMPIfInDiscards = valInDiscards
                        dbdata.SNMPIfInErrors = valInErrors
                        dbdata.SNMPIfInUnknownProtos = valInUnknownProtos
                        dbdata.SNMPIfOutUcastPkts = valOutUcastPkts
                        dbdata.SNMPIfOutNUcastPkts = valOutNUcastPkts
                        dbdata.SNMPIfOutDiscards = valOutDiscards
                        dbdata.SNMPIfOutErrors = valOutErrors
                        dbdata.SNMPIfOutQlen = valOutQLen
                        dbdata.SNMPIfLoss = 0
                        dbdata.SNMPInterfaceType = InterfaceType
                        ' The row is queued rather than written here, and the bits-per-second
                        ' values are also pushed to the interface record.
                        ServerDBlog.PutToDBQueue(dbdata)
                        ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, ifInBytes, ifOutBytes)
                    ElseIf Failed = True Then
                        ' Setting RunFirstTime back to True sends the next sample through the
                        ' baseline branch, which stores all counters and timelast again before any
                        ' rate is computed.
                        dSNMPInterfaceV.RunFirstTime = True
                        dSNMPInterfaceV.oldIfInOctets = 0
                        dSNMPInterfaceV.oldIfOutOctets = 0

                        dbdata = New DbQueueData
                        dbdata.CreateSNMPStatistics = True
                        dbdata.SNMPDevice = INET_ATON(ipaddress)
                        dbdata.SNMPTimeCollected = DateToUtc(CInt(timecollected.Month.ToString), CInt(timecollected.Day.ToString), timecollected.ToLongTimeString, CInt(timecollected.Year.ToString))
                        dbdata.SNMPInterfaceID = IfInterface
                        dbdata.SNMPIfInbps = 0
                        dbdata.SNMPIfInBytes = 0
                        dbdata.SNMPIfOutbps = 0
                        dbdata.SNMPIfOutBytes = 0
                        dbdata.SNMPIfInUcastPkts = 0
                        dbdata.SNMPIfInNUcastPkts = 0
                        dbdata.SNMPIfInDiscards = 0
                        dbdata.SNMPIfInErrors = 0
                        dbdata.SNMPIfInUnknownProtos = 0
                        dbdata.SNMPIfOutUcastPkts = 0
                        dbdata.SNMPIfOutNUcastPkts = 0
                        dbdata.SNMPIfOutDiscards = 0
                        dbdata.SNMPIfOutErrors = 0
                        dbdata.SNMPIfOutQlen = 0
                        ' Loss 100 marks this collection time as a failed sample in the stored
                        ' history.
                        dbdata.SNMPIfLoss = 100
                        dbdata.SNMPInterfaceType = InterfaceType
                        ServerDBlog.PutToDBQueue(dbdata)
                        ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, 0, 0)
                    End If
                Else

                    ' timelast is set before the Failed test, so even a failed first sample
                    ' records its time.
                    dSNMPInterfaceV.timelast = ifTimeNow
                    If Failed = True Then
                        ' Only the octet baselines are cleared. RunFirstTime stays True, so the
                        ' next call tries again to set a baseline.
                        dSNMPInterfaceV.oldIfInOctets = 0
                        dSNMPInterfaceV.oldIfOutOctets = 0

                        dbdata = New DbQueueData
                        dbdata.CreateSNMPStatistics = True
                        dbdata.SNMPDevice = INET_ATON(ipaddress)
                        dbdata.SNMPTimeCollected = DateToUtc(CInt(timecollected.Month.ToString), CInt(timecollected.Day.ToString), timecollected.ToLongTimeString, CInt(timecollected.Year.ToString))
                        dbdata.SNMPInterfaceID = IfInterface
                        dbdata.SNMPIfInbps = 0
                        dbdata.SNMPIfInBytes = 0
                        dbdata.SNMPIfOutbps = 0
                        dbdata.SNMPIfOutBytes = 0
                        dbdata.SNMPIfInUcastPkts = 0
                        dbdata.SNMPIfInNUcastPkts = 0
                        dbdata.SNMPIfInDiscards = 0
                        dbdata.SNMPIfInErrors = 0
                        dbdata.SNMPIfInUnknownProtos = 0
                        dbdata.SNMPIfOutUcastPkts = 0
                        dbdata.SNMPIfOutNUcastPkts = 0
                        dbdata.SNMPIfOutDiscards = 0
                        dbdata.SNMPIfOutErrors = 0
                        dbdata.SNMPIfOutQlen = 0
                        dbdata.SNMPIfLoss = 100
                        dbdata.SNMPInterfaceType = InterfaceType
                        ServerDBlog.PutToDBQueue(dbdata)
                        ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, 0, 0)

                    Else
                        IfInOctets = IfInOctets
                        IfOutOctets = IfOutOctets
                        ' All twelve baselines take this sample's readings, and clearing
                        ' RunFirstTime lets the next call compute real deltas against them.
                        dSNMPInterfaceV.oldIfInDiscards = CLng(IfInDiscards)
                        dSNMPInterfaceV.oldIfInErrors = CLng(IfInErrors)
                        dSNMPInterfaceV.oldIfInNUcastPkts = CLng(IfInNUcastPkts)
                        dSNMPInterfaceV.oldIfInOctets = CLng(IfInOctets)
                        dSNMPInterfaceV.oldIfInUcastPkts = CLng(IfInUcastPkts)
                        dSNMPInterfaceV.oldIfInUnknownProtos = CLng(IfInUnknownProtos)
                        dSNMPInterfaceV.oldIfOutDiscards = CLng(IfOutDiscards)
                        dSNMPInterfaceV.oldIfOutErrors = CLng(IfOutErrors)
                        dSNMPInterfaceV.oldIfOutNUcastPkts = CLng(IfOutNUcastPkts)
                        dSNMPInterfaceV.oldIfOutOctets = CLng(IfOutOctets)
                        dSNMPInterfaceV.oldIfOutQlen = CLng(IfOutQLen)
                        dSNMPInterfaceV.oldIfOutUcastPkts = CLng(IfOutUcastPkts)
                        dSNMPInterfaceV.RunFirstTime = False
                        ' This zero row with loss 0 gives the baseline sample its own history
                        ' entry without reporting any traffic.
                        dbdata = New DbQueueData
                        dbdata.CreateSNMPStatistics = True
                        dbdata.SNMPDevice = INET_ATON(ipaddress)
                        dbdata.SNMPTimeCollected = DateToUtc(CInt(timecollected.Month.ToString), CInt(timecollected.Day.ToString), timecollected.ToLongTimeString, CInt(timecollected.Year.ToString))
                        dbdata.SNMPInterfaceID = IfInterface
                        dbdata.SNMPIfInbps = 0
                        dbdata.SNMPIfInBytes = 0
                        dbdata.SNMPIfOutbps = 0
                        dbdata.SNMPIfOutBytes = 0
                        dbdata.SNMPIfInUcastPkts = 0
                        dbdata.SNMPIfInNUcastPkts = 0
                        dbdata.SNMPIfInDiscards = 0
                        dbdata.SNMPIfInErrors = 0
                        dbdata.SNMPIfInUnknownProtos = 0
                        dbdata.SNMPIfOutUcastPkts = 0
                        dbdata.SNMPIfOutNUcastPkts = 0
                        dbdata.SNMPIfOutDiscards = 0
                        dbdata.SNMPIfOutErrors = 0
                        dbdata.SNMPIfOutQlen = 0
                        dbdata.SNMPIfLoss = 0
                        dbdata.SNMPInterfaceType = InterfaceType
                        ServerDBlog.PutToDBQueue(dbdata)
                        ' ifInBytes and ifOutBytes are still 0 on this path, so the interface
                        ' record gets zero throughput.
                        ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, ifInBytes, ifOutBytes)
                    End If

                End If
                ' Runs after any of the three branches once a unique entry was found; the status
                ' values are also kept on the entry as old* fields.
                Try
                    ifAdmin = ifAdminStatus
                    ifOper = ifOperStatus
                    LastChange = ifLastChange
                    speed = CLng(IfSpeed)
                    dSNMPInterfaceV.oldifAdminStatus = ifAdmin
                    dSNMPInterfaceV.oldifOperStatus = ifOper
                    dSNMPInterfaceV.oldifLastChange = LastChange
                    dSNMPInterfaceV.oldifSpeed = speed
                    If Failed = True Then
                        ' The device key comes from Me.IPAddress, not from the ipaddress argument.
                        ' Failed includes the timestamp check above, so a sample whose time did
                        ' not advance reports the caller's StatusText with 0. CLng throws on
                        ' non-numeric LastChange text, and the empty Catch then skips the status
                        ' update with nothing logged.
                        ServerDBlog.SNMP_UpdateInterface_Status(INET_ATON(Me.IPAddress), IfInterface, ifAdmin, ifOper, CLng(LastChange), StatusText, 0, InterfaceType, speed)
                    Else
                        ' A successful sample reports the status text "Ok" with 1.
                        ServerDBlog.SNMP_UpdateInterface_Status(INET_ATON(Me.IPAddress), IfInterface, ifAdmin, ifOper, CLng(LastChange), "Ok", 1, InterfaceType, speed)
                    End If
                Catch ex As Exception

                End Try
            End If

        Catch ex As Exception
            ' Errors in the outer block are logged with the method name and the device IP, and no
            ' further row is queued for this sample.
            RaiseEvent WriteToErrorLog("saveWMIInOutAllCounters " & Me.IPAddress, ex.Message)
        Finally
            dSNMPInterfaceV = Nothing
            dbdata = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Delta of a 32-bit counter that may have wrapped at 2^32. Example: old 4,294,967,000 and new
    ''' 200 give 200 + 296 = 496. Equal values return 0, because iVal keeps its default.
    ''' </summary>
    Public Function CalcCounter(OldVal As Long, NewVal As Long) As Long
        Dim iVal As Long
        Try
            If (NewVal > OldVal) Then
                iVal = (NewVal - OldVal)
            ElseIf (NewVal < OldVal) Then
                ' Adds the part left before the wrap (2^32 − old) to the new reading.
                iVal = NewVal + (4294967296L - OldVal)
            End If
            Return iVal
        Catch ex As Exception
        End Try


    End Function
    ''' <summary>
    ''' Delta of a 64-bit counter that may have wrapped. Since NewVal &lt; OldVal in the wrap case,
    ''' New + (Max − Old) + 1 cannot overflow. Example: old = Max − 9 and new 5 give 5 + 9 + 1 = 15.
    ''' Equal values return 0.
    ''' </summary>
    Public Function CalcHCCounter(OldVal As ULong, NewVal As ULong) As ULong
        Dim iVal As ULong
        Try
            If (NewVal > OldVal) Then
                iVal = (NewVal - OldVal)
            ElseIf (NewVal < OldVal) Then
                iVal = NewVal + (ULong.MaxValue - OldVal) + 1UL
            End If
            Return iVal
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' SNMP version of the octet save. It handles only in and out octets, works across 32-bit wrap,
    ''' and assumes a fixed 300-second interval instead of measuring time.
    ''' </summary>
    Public Sub saveSNMPInOut(timecollected As Date, ipaddress As String, IfInterface As Integer, IfInOctets As Long, IfOutOctets As Long, Failed As Boolean)

        Dim dbdata As DbQueueData
        Dim dSNMPInterfaceV As SNMP_InterfaceTraffic
        Dim ifInBytes As Long
        Dim ifOutBytes As Long
        Dim valInOctets As Long
        Dim valOutOctets As Long
        Try
            Dim query As IEnumerable(Of SNMP_InterfaceTraffic) = From i As SNMP_InterfaceTraffic In snmpInterfaces Where i.IfInterface = IfInterface

            ' The query result is never Nothing, so the test below always passes. The entry
            ' actually used is fetched by snmpInterfaces(IfInterface), and if that lookup fails,
            ' the exception goes to the Catch and is logged.
            Dim matchingInterfaces As Object = query.Select(Function(i) i)

            If Not IsNothing(matchingInterfaces) Then
                dSNMPInterfaceV = New SNMP_InterfaceTraffic
                dSNMPInterfaceV = snmpInterfaces(IfInterface)
                If Failed = False Then
                    If dSNMPInterfaceV.oldIfInOctets > 0 Then
                        If IfInOctets > dSNMPInterfaceV.oldIfInOctets Then
                            valInOctets = IfInOctets - dSNMPInterfaceV.oldIfInOctets
                            ifInBytes = valInOctets * 8
                            ' Bits per second over the fixed 300 s: a delta of 3,000,000 bytes
                            ' gives 24,000,000 bits / 300 = 80,000.
                            ifInBytes = CLng(ifInBytes / 300)
                            dSNMPInterfaceV.oldIfInOctets = IfInOctets
                        ElseIf IfInOctets < dSNMPInterfaceV.oldIfInOctets Then
                            ' Wrap case, the same formula as CalcCounter: old 4,294,000,000 and
                            ' new 1,000,000 give 1,000,000 + 967,296 = 1,967,296 bytes.
                            valInOctets = IfInOctets + (4294967296L - dSNMPInterfaceV.oldIfInOctets)
                            ifInBytes = valInOctets * 8
                            ifInBytes = CLng(ifInBytes / 300)
                            dSNMPInterfaceV.oldIfInOctets = IfInOctets
                        End If
                    Else
                        ' Baseline only; the queued row below carries zeros for this sample.
                        dSNMPInterfaceV.oldIfInOctets = IfInOctets
                    End If

                    If dSNMPInterfaceV.oldIfOutOctets > 0 Then
                        If IfOutOctets > dSNMPInterfaceV.oldIfOutOctets Then
                            valOutOctets = IfOutOctets - dSNMPInterfaceV.oldIfOutOctets
                            ifOutBytes = valOutOctets * 8
                            ifOutBytes = CLng(ifOutBytes / 300)
                            dSNMPInterfaceV.oldIfOutOctets = IfOutOctets
                        ElseIf IfOutOctets < dSNMPInterfaceV.oldIfOutOctets Then
                            valOutOctets = IfOutOctets + (4294967296L - dSNMPInterfaceV.oldIfOutOctets)
                            ifOutBytes = valOutOctets * 8
                            ifOutBytes = CLng(ifOutBytes / 300)
                            dSNMPInterfaceV.oldIfOutOctets = IfOutOctets
                        End If
                    Else
                        dSNMPInterfaceV.oldIfOutOctets = IfOutOctets
                    End If

                    ' This row sets only the device, time, interface and octet fields; loss and
                    ' interface type are not assigned on this path.
                    dbdata = New DbQueueData
                    'Write the SNMP History
                    dbdata.CreateSNMPStatistics = True
                    ' Uses Me.IPAddress for the device key; the ipaddress argument is not read.
                    dbdata.SNMPDevice = INET_ATON(Me.IPAddress)
                    dbdata.SNMPTimeCollected = DateToUtc(timecollected.Month, timecollected.Day, timecollected.ToLongTimeString, timecollected.Year)
                    dbdata.SNMPInterfaceID = IfInterface
                    dbdata.SNMPIfInbps = ifInBytes
                    dbdata.SNMPIfInBytes = valInOctets
                    dbdata.SNMPIfOutbps = ifOutBytes
                    dbdata.SNMPIfOutBytes = valOutOctets
                    ServerDBlog.PutToDBQueue(dbdata)
                Else
                    ' A failed sample clears both baselines, so the next successful sample only
                    ' sets them again.
                    dSNMPInterfaceV.oldIfInOctets = 0
                    dSNMPInterfaceV.oldIfOutOctets = 0
                    dbdata = New DbQueueData
                    'Write the SNMP History
                    dbdata.CreateSNMPStatistics = True
                    dbdata.SNMPDevice = INET_ATON(Me.IPAddress)
                    dbdata.SNMPTimeCollected = DateToUtc(timecollected.Month, timecollected.Day, timecollected.ToLongTimeString, timecollected.Year)
                    dbdata.SNMPInterfaceID = IfInterface
                    dbdata.SNMPIfInbps = 0
                    dbdata.SNMPIfInBytes = 0
                    dbdata.SNMPIfOutbps = 0
                    dbdata.SNMPIfOutBytes = 0
                    ServerDBlog.PutToDBQueue(dbdata)
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged with the device IP and the call returns normally. The WMI path
            ' above logs only its outer exceptions.
            RaiseEvent WriteToErrorLog("SaveSNMPInOut " & Me.IPAddress, ex.Message)
        Finally
            dbdata = Nothing
            dSNMPInterfaceV = Nothing

        End Try
    End Sub
    ''' <summary>
    ''' Returns the device's interface index and status list. When a network agent ID is configured
    ''' the agent is asked; otherwise the device is queried directly with its read and write
    ''' communities and SNMP version. Exceptions are swallowed and the function returns Nothing.
    ''' </summary>
    Public Function getSNMPAllInterfaces() As List(Of SNMP_IfIndexOperationalStatus)
        Dim SnmpInfo As New NSSnmpInfo.SNMP_Info
        Try

            If Not String.IsNullOrEmpty(DeviceConfiguration.NetworkAgentID) Then
                Return NetworkAgent_getSNMP_IfIndex()
            Else
                Return SnmpInfo.getSNMP_IfIndex2(DeviceConfiguration.IPAddress, DeviceConfiguration.CredentialSNMP.CommunityRead, DeviceConfiguration.CredentialSNMP.CommunityWrite, DeviceConfiguration.CredentialSNMP.ProtocolVersion)
            End If

        Catch ex As Exception

        Finally
            ' The returned list has already been evaluated before Finally runs, so clearing the
            ' local here does not affect it.
            SnmpInfo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sets an interface's alias through the network agent. It sends one ASCII-string varbind for
    ''' the IF-MIB ifAlias column, with IfIndex appended to select the row, and returns the agent's
    ''' reply. An empty reply or any exception gives Nothing.
    ''' </summary>
    Public Function NetworkAgent_WriteInterfaceAlias(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential, Timeout As Integer, IfIndex As Integer, IfAlias As String) As SNMP_Data

        Dim vbValue As SNMP_Data
        Dim lData As New List(Of SNMP_Data_Value)
        Try
            Dim dv As New SNMP_Data_Value("1.3.6.1.2.1.31.1.1.1.18." & IfIndex, SNMP_DataType.AsciiString, IfAlias)
            lData.Add(dv)
            ' The agent does the actual SNMP set on the device using the given credential and
            ' timeout.
            vbValue = NetworkAgentService.NetworkAgent_SNMPSet(NetworkAgentID, IPAddress, lData, Cred, Timeout)
            If Not IsNothing(vbValue) Then
                Return vbValue
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally
            ' The Return value is fixed before Finally runs, so clearing vbValue does not change
            ' what the caller gets.
            vbValue = Nothing
            lData = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Brings an interface up by setting the IF-MIB ifAdminStatus column to 1 for the given
    ''' IfIndex, sent through the network agent. Returns the agent's reply, or Nothing on an empty
    ''' reply or any exception.
    ''' </summary>
    Public Function NetworkAgent_EnableSNMPInterface(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential, Timeout As Integer, IfIndex As Integer) As SNMP_Data

        Dim vbValue As SNMP_Data
        Dim lData As New List(Of SNMP_Data_Value)
        Dim dv As SNMP_Data_Value
        Try

            dv = New SNMP_Data_Value("1.3.6.1.2.1.2.2.1.7." & IfIndex, SNMP_DataType.Integer, 1)
            lData.Add(dv)
            vbValue = NetworkAgentService.NetworkAgent_SNMPSet(NetworkAgentID, IPAddress, lData, Cred, Timeout)
            If Not IsNothing(vbValue) Then
                Return vbValue
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally
            vbValue = Nothing
            lData = Nothing
            dv = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Sets ifAdminStatus to 2, down, through the network agent. The set uses the Timeout argument
    ''' as its timeout.
    ''' </summary>
    Public Function NetworkAgent_DisableSNMPInterface(NetworkAgnetID As String, IPAddress As String, Cred As DeviceCredential, Timeout As Integer, IfIndex As Integer) As SNMP_Data

        Dim lData As New List(Of SNMP_Data_Value)
        Dim dv As SNMP_Data_Value
        Dim vbValue As SNMP_Data
        Try
            ' Same ifAdminStatus column and row selection as the enable call; only the integer
            ' value differs. Any exception during the set returns Nothing.
            dv = New SNMP_Data_Value("1.3.6.1.2.1.2.2.1.7." & IfIndex, SNMP_DataType.Integer, 2)
            lData.Add(dv)
            vbValue = NetworkAgentService.NetworkAgent_SNMPSet(NetworkAgnetID, IPAddress, lData, Cred, Timeout)
            If Not IsNothing(vbValue) Then
                Return vbValue
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing

        Finally
            vbValue = Nothing
            lData = Nothing
            dv = Nothing

        End Try
    End Function
#End Region




End Class
