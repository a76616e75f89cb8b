' Turns one SNMP poll of one interface's raw counters into per-poll deltas and rates, queues a
' statistics row for the database, and records the interface's current rate and status. The
' interface is found by ifIndex in snmpInterfaces. Its SNMP_InterfaceTraffic entry carries the
' state shared between calls: the previous reading of each counter, the time of the last poll and
' the RunFirstTime flag. A first call, or the first call after a failed one, only seeds those
' baselines and writes a row with zero traffic. Later calls subtract each stored baseline from the
' new reading, allowing for counter wrap, and then keep the new reading as the next baseline.
' Calls for one interface must arrive in time order, because a poll no later than the previous one
' counts as failed and sends the interface back to seeding.
Imports System.Threading
Imports NSMSTeams.Office365ConnectorAPI.Models.Potentialaction
Imports System.Net
Imports System.Net.Mail
Imports NSMSTeams.Office365ConnectorAPI
Imports NSslackClient
Imports FGServerComm
Imports PelbeVel

Partial Public Class SyslogHost

    ''' <summary>
    ''' The 32-bit arguments are used for SNMP version 1 and the HC (64-bit) ones for version 2.
    ''' With any other version, no octet or version-gated packet delta is computed and no statistics
    ''' row is queued when the poll succeeds. The 32-bit-only counters and the HC out non-unicast
    ''' baseline are still updated, and the status is still written. Failed comes in from the
    ''' caller, and this method can also set it.
    ''' </summary>
    Public Sub saveSNMPInOutAllCounters(ByVal timecollected As DateTime, ByVal ipaddress As String, ByVal IfInterface As Integer, ByVal IfInOctets As Int64, ByVal IfOutOctets As Int64, ByVal IfInUcastPkts As Int64, ByVal IfInNUcastPkts As Int64, ByVal IfInDiscards As Int64, ByVal IfInErrors As Int64, ByVal IfInUnknownProtos As Int64, ByVal IfOutUcastPkts As Int64, ByVal IfOutNUcastPkts As Int64, ByVal IfOutDiscards As Int64, ByVal IfOutErrors As Int64, ByVal IfOutQLen As Int64, ByVal Failed As Boolean, ByVal newUptime As Int64, ByVal oldUptime As Int64, ByVal SNMPversion As Integer, Optional ByVal ifHCInOctets As UInt64 = 0, Optional ByVal ifHCInUcastPkts As UInt64 = 0, Optional ByVal ifHCInNucastPkts As UInt64 = 0, Optional ByVal ifHCOutOctets As UInt64 = 0, Optional ByVal ifHCOutUcastPkts As UInt64 = 0, Optional ByVal ifHCOutNucastPkts As UInt64 = 0, Optional ByVal ifAdminStatus As Integer = 0, Optional ByVal ifOperStatus As Integer = 0, Optional ByVal ifLastChange As String = "", Optional ByVal StatusText As String = "", Optional ByVal InterfaceType As Integer = 0, Optional ByVal IfSpeed As Int64 = 0)

        Dim iface As SNMP_InterfaceTraffic
        Dim statisticsRow As DbQueueData
        Try
            ' Every delta starts at 0, so a counter that is seeded, unchanged or skipped in this
            ' call reports 0 in the row.
            Dim InOctetsDelta As Int64 = 0
            Dim OutOctetsDelta As Int64 = 0
            ' Despite the name, InBytesDelta and OutBytesDelta end up holding a bit rate: octets ×
            ' 8 divided by DeltaTime. The octet deltas themselves go in InOctetsDelta and
            ' OutOctetsDelta, or in the _64 variables for version 2.
            Dim InBytesDelta As Int64 = 0
            Dim OutBytesDelta As Int64 = 0


            Dim InBytesDelta_64 As UInt64 = 0

            Dim OutBytesDelta_64 As UInt64 = 0

            Dim InUcastPacketsDelta As Int64 = 0
            Dim InNUcastPacketsDelta As Int64 = 0

            Dim InUcastPacketsDelta_64 As UInt64 = 0
            Dim InNUcastPacketsDelta_64 As UInt64 = 0

            Dim InDiscardsDelta As Int64 = 0
            Dim InErrosDelta As Int64 = 0
            Dim InUnknownProtosDelta As Int64 = 0

            Dim OutUcastPacketsDelta As Int64 = 0
            Dim OutNUcastPacketsDelta As Int64 = 0

            Dim OutUcastPacketsDelta_64 As UInt64 = 0
            Dim OutNUcastPacketsDelta_64 As UInt64 = 0

            Dim OutDiscardsDelta As Int64 = 0
            Dim OutErrorsDelta As Int64 = 0
            Dim OutQlenDelta As Int64 = 0

            Dim ifAdminStatusNow As Integer = 0
            Dim ifOperStatusNow As Integer = 0
            Dim ifLastChangeNow As String = ""
            Dim ifSpeedNow As Int64 = 0
            Dim timeNowMinuteStart As Int64 = 0
            Dim DeltaTime As Int64 = 0

            ' DateTimeToUtc gives this poll's time. Its difference from iface.timelast is the
            ' DeltaTime divisor for every rate below.
            timeNowMinuteStart = datimeFunctions.DateTimeToUtc(timecollected)

            Dim ifaces As List(Of SNMP_InterfaceTraffic) = snmpInterfaces.Where(Function(i) i.ifIndex = IfInterface).Select(Function(i) i).ToList

            If (Not IsNothing(ifaces)) And ifaces.Count = 1 Then
                iface = ifaces(0)
                If iface.RunFirstTime = False Then
                    Try
                        ' DeltaTime is set only when time moved forward, so it is always positive
                        ' when a rate divides by it. An equal or earlier time, or an exception
                        ' while comparing, marks the poll Failed instead and leaves timelast
                        ' unchanged.
                        If timeNowMinuteStart > iface.timelast Then
                            DeltaTime = timeNowMinuteStart - iface.timelast
                            iface.timelast = timeNowMinuteStart
                        Else
                            ' OUT OF SEQUENCE
                            Failed = True

                        End If
                    Catch ex As Exception
                        Failed = True
                    End Try


                    ' The success path updates every counter baseline before any row is built, so
                    ' an exception while building the row still leaves the baselines advanced.
                    If Failed = False Then
                        Dim maxCounter As UInt64

                        ' Physical interface octet readings are scaled by 4, and so is their wrap
                        ' ceiling: 4294967296 × 4 = 17179869184. The first-time branch applies the
                        ' same scaling, so baselines and new readings are in the same units. Any
                        ' other interface type uses the unscaled 32-bit ceiling, 2^32.
                        If iface.InterfaceType = SNMP_InterfaceType.Physical_Interface Then
                            IfInOctets *= 4
                            IfOutOctets *= 4
                            maxCounter = 17179869184UL
                        Else
                            maxCounter = 4294967296UL
                        End If

                        ' Only the octet counters and the unicast and non-unicast packet
                        ' counters switch between 32-bit and HC by version. Discards, errors,
                        ' unknown protos and OutQLen always use the 32-bit arguments.
                        If SNMPversion = 1 Then

                            ' Get deltas

                            ' If count is greater than last count
                            If iface.oldIfInOctets > 0 Then
                                ' When the reading equals the baseline, neither branch runs: the
                                ' delta and rate stay 0 and the baseline is kept as it is.
                                If IfInOctets > iface.oldIfInOctets Then
                                    InOctetsDelta = IfInOctets - iface.oldIfInOctets
                                    ' The / operator yields a Double, and CLng rounds it to the
                                    ' nearest whole number, with ties going to the even one. For
                                    ' example, 1001 octets over a DeltaTime of 16 gives 8008 / 16
                                    ' = 500.5, which is stored as 500. A rise of 750000 octets
                                    ' over 60 gives 100000.
                                    InBytesDelta = CLng(((InOctetsDelta * 8) / DeltaTime))
                                    iface.oldIfInOctets = IfInOctets
                                ElseIf IfInOctets < iface.oldIfInOctets Then

                                    ' The counter wrapped, so the delta is new + (ceiling − old).
                                    ' With old 4294967000, new 200 and ceiling 4294967296, this
                                    ' gives 200 + 296 = 496.
                                    InOctetsDelta = IfInOctets + (maxCounter - iface.oldIfInOctets)
                                    InBytesDelta = CLng(((InOctetsDelta * 8) / DeltaTime))
                                    iface.oldIfInOctets = IfInOctets

                                End If
                            Else
                                ' A baseline of 0 means no baseline is held yet. The reading is
                                ' stored and no delta is reported for this poll. Every counter
                                ' below follows the same rule, so a counter that keeps reading 0
                                ' keeps re-seeding and never reports a delta until it turns
                                ' non-zero.
                                iface.oldIfInOctets = IfInOctets

                            End If

                            If iface.oldIfOutOctets > 0 Then
                                If IfOutOctets > iface.oldIfOutOctets Then
                                    OutOctetsDelta = IfOutOctets - iface.oldIfOutOctets
                                    OutBytesDelta = CLng(((OutOctetsDelta * 8) / DeltaTime))
                                    iface.oldIfOutOctets = IfOutOctets
                                ElseIf IfOutOctets < iface.oldIfOutOctets Then
                                    OutOctetsDelta = IfOutOctets + (maxCounter - iface.oldIfOutOctets)
                                    OutBytesDelta = CLng(((OutOctetsDelta * 8) / DeltaTime))
                                    iface.oldIfOutOctets = IfOutOctets
                                End If
                            Else
                                iface.oldIfOutOctets = IfOutOctets
                            End If

                        ElseIf SNMPversion = 2 Then

                            ' Version 2 rates come from the HC octet arguments, which the ×4
                            ' scaling above does not touch. InOctetsDelta and OutOctetsDelta stay
                            ' 0 on this path, and the byte counts in the row come from
                            ' InBytesDelta_64 and OutBytesDelta_64.
                            If iface.oldIfHCInOctets > 0 Then
                                If ifHCInOctets > iface.oldIfHCInOctets Then
                                    InBytesDelta_64 = ifHCInOctets - iface.oldIfHCInOctets
                                    InBytesDelta = CLng(((InBytesDelta_64 * 8) / DeltaTime))
                                    iface.oldIfHCInOctets = ifHCInOctets
                                ElseIf ifHCInOctets < iface.oldIfHCInOctets Then
                                    ' The same wrap rule as the 32-bit case, but with 2^64
                                    ' (UInt64.MaxValue + 1) as the ceiling.
                                    InBytesDelta_64 = ifHCInOctets + (UInt64.MaxValue - iface.oldIfHCInOctets) + 1UL
                                    InBytesDelta = CLng(((InBytesDelta_64 * 8) / DeltaTime))
                                    iface.oldIfHCInOctets = ifHCInOctets

                                End If
                            Else
                                iface.oldIfHCInOctets = ifHCInOctets

                            End If

                            If iface.oldIfHCOutOctets > 0 Then
                                If ifHCOutOctets > iface.oldIfHCOutOctets Then
                                    OutBytesDelta_64 = ifHCOutOctets - iface.oldIfHCOutOctets
                                    OutBytesDelta = CLng(((OutBytesDelta_64 * 8) / DeltaTime))
                                    iface.oldIfHCOutOctets = ifHCOutOctets
                                ElseIf ifHCOutOctets < iface.oldIfHCOutOctets Then
                                    ' The new reading is below the baseline, so new + (MaxValue −
                                    ' old) stays below MaxValue and the final + 1 cannot overflow.
                                    ' For example, with old = UInt64.MaxValue − 99 and new = 50,
                                    ' the delta is 50 + 99 + 1 = 150.
                                    OutBytesDelta_64 = ifHCOutOctets + (UInt64.MaxValue - iface.oldIfHCOutOctets) + 1UL
                                    OutBytesDelta = CLng(((OutBytesDelta_64 * 8) / DeltaTime))
                                    iface.oldIfHCOutOctets = ifHCOutOctets
                                End If
                            Else
                                iface.oldIfHCOutOctets = ifHCOutOctets
                            End If

                        End If

                        ' If count is greater than last count
                        If SNMPversion = 1 Then
                            If iface.oldIfInUcastPkts > 0 Then
                                ' CalcCounter receives the baseline first and the new reading
                                ' second, and its result is taken as the packet delta. The
                                ' baseline is replaced by the reading whatever the result is.
                                InUcastPacketsDelta = CalcCounter(iface.oldIfInUcastPkts, IfInUcastPkts)
                                iface.oldIfInUcastPkts = IfInUcastPkts
                                If InUcastPacketsDelta > 0 Then
                                End If
                            Else
                                iface.oldIfInUcastPkts = IfInUcastPkts
                                If IfInUcastPkts > 0 Then
                                    ' error on the unicast packets
                                End If
                            End If
                        ElseIf SNMPversion = 2 Then
                            ' Version 2 keeps its packet baselines in separate oldIfHC fields.
                            ' CalcHCCounter produces their deltas, with the baseline passed first
                            ' as with CalcCounter.
                            If iface.oldIfHCInUcastPkts > 0 Then
                                InUcastPacketsDelta_64 = CalcHCCounter(iface.oldIfHCInUcastPkts, ifHCInUcastPkts)
                                iface.oldIfHCInUcastPkts = ifHCInUcastPkts
                            Else
                                iface.oldIfHCInUcastPkts = ifHCInUcastPkts
                            End If
                        End If

                        If SNMPversion = 1 Then
                            If iface.oldIfInNUcastPkts > 0 Then
                                InNUcastPacketsDelta = CalcCounter(iface.oldIfInNUcastPkts, IfInNUcastPkts)
                                iface.oldIfInNUcastPkts = IfInNUcastPkts
                                If InNUcastPacketsDelta > 0 Then
                                End If
                            Else
                                iface.oldIfInNUcastPkts = IfInNUcastPkts
                                If IfInNUcastPkts > 0 Then
                                    ' error on the InNonUnicast packets

                                End If
                            End If
                        ElseIf SNMPversion = 2 Then
                            If iface.oldIfHCInNUcastPkts > 0 Then
                                InNUcastPacketsDelta_64 = CalcHCCounter(iface.oldIfHCInNUcastPkts, ifHCInNucastPkts)
                                iface.oldIfHCInNUcastPkts = ifHCInNucastPkts
                                If InNUcastPacketsDelta_64 > 2147483647 Then
                                End If
                            Else
                                iface.oldIfHCInNUcastPkts = ifHCInNucastPkts
                            End If
                        End If

                        ' Discards, errors and unknown protocols follow the zero-baseline rule
                        ' with CalcCounter. They are stored in the row as per-poll changes, not as
                        ' rates.
                        If iface.oldIfInDiscards > 0 Then
                            InDiscardsDelta = CalcCounter(iface.oldIfInDiscards, IfInDiscards)
                            iface.oldIfInDiscards = IfInDiscards
                            If InDiscardsDelta > 0 Then
                            End If
                        Else
                            iface.oldIfInDiscards = IfInDiscards
                            If IfInDiscards > 0 Then
                                ' error on the indiscards packets
                            End If
                        End If

                        If iface.oldIfInErrors > 0 Then
                            InErrosDelta = CalcCounter(iface.oldIfInErrors, IfInErrors)
                            iface.oldIfInErrors = IfInErrors
                            If InErrosDelta > 0 Then
                            End If
                        Else
                            iface.oldIfInErrors = IfInErrors
                            If IfInErrors > 0 Then
                                ' error on Inerrors
                            End If
                        End If

                        If iface.oldIfInUnknownProtos > 0 Then
                            InUnknownProtosDelta = CalcCounter(iface.oldIfInUnknownProtos, IfInUnknownProtos)
                            iface.oldIfInUnknownProtos = IfInUnknownProtos
                            If InUnknownProtosDelta > 0 Then
                            End If
                        Else
                            iface.oldIfInUnknownProtos = IfInUnknownProtos
                            If IfInUnknownProtos > 0 Then
                                ' error InUnknownProtos
                            End If
                        End If

                        If SNMPversion = 1 Then
                            If iface.oldIfOutUcastPkts > 0 Then
                                OutUcastPacketsDelta = CalcCounter(iface.oldIfOutUcastPkts, IfOutUcastPkts)
                                iface.oldIfOutUcastPkts = IfOutUcastPkts
                                If OutUcastPacketsDelta > 0 Then
                                End If
                            Else
                                iface.oldIfOutUcastPkts = IfOutUcastPkts
                                If IfOutUcastPkts > 0 Then
                                    ' errorOutUcast packaets
                                End If
                            End If
                        ElseIf SNMPversion = 2 Then
                            If iface.oldIfHCOutUcastPkts > 0 Then
                                OutUcastPacketsDelta_64 = CalcHCCounter(iface.oldIfHCOutUcastPkts, ifHCOutUcastPkts)
                                iface.oldIfHCOutUcastPkts = ifHCOutUcastPkts
                            Else
                                iface.oldIfHCOutUcastPkts = ifHCOutUcastPkts
                            End If
                        End If

                        If SNMPversion = 1 Then
                            If iface.oldIfOutNUcastPkts > 0 Then
                                OutNUcastPacketsDelta = CalcCounter(iface.oldIfOutNUcastPkts, IfOutNUcastPkts)
                                iface.oldIfOutNUcastPkts = IfOutNUcastPkts
                            Else
                                iface.oldIfOutNUcastPkts = IfOutNUcastPkts
                            End If
                        End If

                        ' Computed for both versions from the HC argument, and stored for
                        ' version 2. Its baseline is separate from oldIfOutNUcastPkts, which the
                        ' first-time branch seeds.
                        If iface.oldIfHCOutNUcastPkts > 0 Then
                            OutNUcastPacketsDelta_64 = CalcHCCounter(iface.oldIfHCOutNUcastPkts, ifHCOutNucastPkts)
                            iface.oldIfHCOutNUcastPkts = ifHCOutNucastPkts
                        Else
                            iface.oldIfHCOutNUcastPkts = ifHCOutNucastPkts
                        End If

                        If iface.oldIfOutDiscards > 0 Then
                            OutDiscardsDelta = CalcCounter(iface.oldIfOutDiscards, IfOutDiscards)
                            iface.oldIfOutDiscards = IfOutDiscards
                            If OutDiscardsDelta > 0 Then
                            End If
                        Else
                            iface.oldIfOutDiscards = IfOutDiscards
                            If IfOutDiscards > 0 Then
                                ' error on the OutDiscards
                            End If
                        End If

                        If iface.oldIfOutErrors > 0 Then
                            OutErrorsDelta = CalcCounter(iface.oldIfOutErrors, IfOutErrors)
                            iface.oldIfOutErrors = IfOutErrors
                            If OutErrorsDelta > 0 Then
                            End If
                        Else
                            iface.oldIfOutErrors = IfOutErrors
                            If IfOutErrors > 0 Then
                                ' Error on Outerrors
                            End If
                        End If

                        ' OutQLen is treated like the other counters. What gets stored is its
                        ' change since the last poll as returned by CalcCounter, not its current
                        ' value.
                        If iface.oldIfOutQlen > 0 Then
                            OutQlenDelta = CalcCounter(iface.oldIfOutQlen, IfOutQLen)
                            iface.oldIfOutQlen = IfOutQLen
                            If OutQlenDelta > 0 Then
                            End If
                        Else
                            iface.oldIfOutQlen = IfOutQLen
                            If IfOutQLen > 0 Then
                                ' Error on OutQLen
                            End If
                        End If

                        ' In the queued row, every field is a per-poll delta except the in and out
                        ' bps fields, which hold the rates. SNMPIfLoss 0 marks a good poll, and
                        ' the failed rows below use 100 instead.
                        If SNMPversion = 1 Then
                            statisticsRow = New DbQueueData
                            statisticsRow.CreateSNMPStatistics = True
                            statisticsRow.SNMPDevice = INET_ATON(IPAddress)
                            ' SNMPTimeCollected is built by DateToUtc from the month, day, long
                            ' time string and year of timecollected, separately from the
                            ' DateTimeToUtc value used for DeltaTime.
                            statisticsRow.SNMPTimeCollected = datimeFunctions.DateToUtc(timecollected.Month, timecollected.Day, timecollected.ToLongTimeString, timecollected.Year)
                            statisticsRow.SNMPInterfaceID = IfInterface
                            statisticsRow.SNMPIfInbps = InBytesDelta
                            statisticsRow.SNMPIfInBytes = InOctetsDelta
                            statisticsRow.SNMPIfOutbps = OutBytesDelta
                            statisticsRow.SNMPIfOutBytes = OutOctetsDelta
                            statisticsRow.SNMPIfInUcastPkts = InUcastPacketsDelta
                            statisticsRow.SNMPIfInNUcastPkts = InNUcastPacketsDelta
                            statisticsRow.SNMPIfInDiscards = InDiscardsDelta
                            statisticsRow.SNMPIfInErrors = InErrosDelta
                            statisticsRow.SNMPIfInUnknownProtos = InUnknownProtosDelta
                            statisticsRow.SNMPIfOutUcastPkts = OutUcastPacketsDelta
                            statisticsRow.SNMPIfOutNUcastPkts = OutNUcastPacketsDelta
                            statisticsRow.SNMPIfOutDiscards = OutDiscardsDelta
                            statisticsRow.SNMPIfOutErrors = OutErrorsDelta
                            statisticsRow.SNMPIfOutQlen = OutQlenDelta
                            statisticsRow.SNMPIfLoss = 0
                            statisticsRow.SNMPInterfaceType = InterfaceType

                            ServerDBlog.PutToDBQueue(statisticsRow)
                            ' Besides the queued row, the computed in and out rates are also
                            ' passed to SNMP_UpdateInterface_ifInbps_ifOutbps for this device and
                            ' interface.
                            ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, InBytesDelta, OutBytesDelta)
                        ElseIf SNMPversion = 2 Then
                            ' Save 64 bit counters
                            Try


                                statisticsRow = New DbQueueData
                                statisticsRow.CreateSNMPStatistics = True
                                statisticsRow.SNMPDevice = INET_ATON(IPAddress)
                                statisticsRow.SNMPTimeCollected = datimeFunctions.DateToUtc(timecollected.Month, timecollected.Day, timecollected.ToLongTimeString, timecollected.Year)
                                statisticsRow.SNMPInterfaceID = IfInterface
                                statisticsRow.SNMPIfInbps = InBytesDelta
                                ' CLng throws an OverflowException when a UInt64 delta exceeds
                                ' Long.MaxValue. The catch below then logs it, so neither the row
                                ' nor the interface rate is written for this poll, though the
                                ' status update still runs.
                                statisticsRow.SNMPIfInBytes = CULng(CLng(InBytesDelta_64))
                                statisticsRow.SNMPIfOutbps = OutBytesDelta
                                statisticsRow.SNMPIfOutBytes = CULng(CLng(OutBytesDelta_64))
                                statisticsRow.SNMPIfInUcastPkts = CULng(CLng(InUcastPacketsDelta_64))
                                statisticsRow.SNMPIfInNUcastPkts = CULng(CLng(InNUcastPacketsDelta_64))
                                statisticsRow.SNMPIfInDiscards = InDiscardsDelta
                                statisticsRow.SNMPIfInErrors = InErrosDelta
                                statisticsRow.SNMPIfInUnknownProtos = InUnknownProtosDelta
                                statisticsRow.SNMPIfOutUcastPkts = CULng(CLng(OutUcastPacketsDelta_64))
                                statisticsRow.SNMPIfOutNUcastPkts = CULng(CLng(OutNUcastPacketsDelta_64))
                                statisticsRow.SNMPIfOutDiscards = OutDiscardsDelta
                                statisticsRow.SNMPIfOutErrors = OutErrorsDelta
                                statisticsRow.SNMPIfOutQlen = OutQlenDelta
                                statisticsRow.SNMPIfLoss = 0
                                statisticsRow.SNMPInterfaceType = InterfaceType

                                ServerDBlog.PutToDBQueue(statisticsRow)
                                ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, InBytesDelta, OutBytesDelta)

                            Catch ex As Exception
                                RaiseEvent WriteToErrorLog("SaveSNMPInOutAllCounters " & IPAddress & " Interface " & IfInterface & " Save to DB", ex.Message)
                            End Try

                        End If
                    ElseIf Failed = True Then
                        ' Save the Fail record, more than the timeout has been eplased
                        iface.RunFirstTime = True
                        ' A lost poll sends the interface back through the first-time branch on
                        ' its next call, so no delta is computed across the gap. The first-time
                        ' branch reseeds the 32-bit baselines, and the HC baselines are cleared
                        ' here so they reseed through their zero-baseline branches.
                        iface.oldIfInOctets = 0
                        iface.oldIfOutOctets = 0
                        iface.oldIfHCInOctets = 0
                        iface.oldIfHCOutOctets = 0
                        iface.oldIfHCInUcastPkts = 0
                        iface.oldIfHCInNUcastPkts = 0
                        iface.oldIfHCOutUcastPkts = 0
                        iface.oldIfHCOutNUcastPkts = 0

                        ' The failure row reports zero traffic with loss 100, and 0, 0 is passed
                        ' as the interface rate.
                        statisticsRow = New DbQueueData
                        statisticsRow.CreateSNMPStatistics = True
                        statisticsRow.SNMPDevice = INET_ATON(IPAddress)
                        statisticsRow.SNMPTimeCollected = datimeFunctions.DateToUtc(timecollected.Month, timecollected.Day, timecollected.ToLongTimeString, timecollected.Year)
                        statisticsRow.SNMPInterfaceID = IfInterface
                        statisticsRow.SNMPIfInbps = 0
                        statisticsRow.SNMPIfInBytes = 0
                        statisticsRow.SNMPIfOutbps = 0
                        statisticsRow.SNMPIfOutBytes = 0
                        statisticsRow.SNMPIfInUcastPkts = 0
                        statisticsRow.SNMPIfInNUcastPkts = 0
                        statisticsRow.SNMPIfInDiscards = 0
                        statisticsRow.SNMPIfInErrors = 0
                        statisticsRow.SNMPIfInUnknownProtos = 0
                        statisticsRow.SNMPIfOutUcastPkts = 0
                        statisticsRow.SNMPIfOutNUcastPkts = 0
                        statisticsRow.SNMPIfOutDiscards = 0
                        statisticsRow.SNMPIfOutErrors = 0
                        statisticsRow.SNMPIfOutQlen = 0
                        statisticsRow.SNMPIfLoss = 100
                        statisticsRow.SNMPInterfaceType = InterfaceType

                        ServerDBlog.PutToDBQueue(statisticsRow)

                        ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, 0, 0)
                    End If


                Else
                    ' Run First Time do not save averages
                    iface.timelast = timeNowMinuteStart

                    ' A failed poll during seeding leaves RunFirstTime set, so the next call seeds
                    ' again. Only the 32-bit octet baselines are cleared here; the other 32-bit
                    ' baselines are overwritten by the next successful seed.
                    If Failed = True Then
                        ' failed 
                        iface.oldIfInOctets = 0
                        iface.oldIfOutOctets = 0
                        statisticsRow = New DbQueueData
                        statisticsRow.CreateSNMPStatistics = True
                        statisticsRow.SNMPDevice = INET_ATON(IPAddress)
                        statisticsRow.SNMPTimeCollected = datimeFunctions.DateToUtc(timecollected.Month, timecollected.Day, timecollected.ToLongTimeString, timecollected.Year)
                        statisticsRow.SNMPInterfaceID = IfInterface
                        statisticsRow.SNMPIfInbps = 0
                        statisticsRow.SNMPIfInBytes = 0
                        statisticsRow.SNMPIfOutbps = 0
                        statisticsRow.SNMPIfOutBytes = 0
                        statisticsRow.SNMPIfInUcastPkts = 0
                        statisticsRow.SNMPIfInNUcastPkts = 0
                        statisticsRow.SNMPIfInDiscards = 0
                        statisticsRow.SNMPIfInErrors = 0
                        statisticsRow.SNMPIfInUnknownProtos = 0
                        statisticsRow.SNMPIfOutUcastPkts = 0
                        statisticsRow.SNMPIfOutNUcastPkts = 0
                        statisticsRow.SNMPIfOutDiscards = 0
                        statisticsRow.SNMPIfOutErrors = 0
                        statisticsRow.SNMPIfOutQlen = 0
                        statisticsRow.SNMPIfLoss = 100
                        statisticsRow.SNMPInterfaceType = InterfaceType

                        ServerDBlog.PutToDBQueue(statisticsRow)
                        ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, 0, 0)
                    Else

                        ' Save Data
                        If iface.InterfaceType = SNMP_InterfaceType.Physical_Interface Then
                            IfInOctets *= 4
                            IfOutOctets *= 4
                        End If


                        ' Only the 32-bit baselines are seeded here, and the HC fields keep what
                        ' they hold. After a failure has cleared them, a version 2 interface seeds
                        ' them on its next call and reports its first deltas on the call after
                        ' that, one poll later than version 1.
                        iface.oldIfInDiscards = IfInDiscards
                        iface.oldIfInErrors = IfInErrors
                        iface.oldIfInNUcastPkts = IfInNUcastPkts
                        iface.oldIfInOctets = IfInOctets
                        iface.oldIfInUcastPkts = IfInUcastPkts
                        iface.oldIfInUnknownProtos = IfInUnknownProtos
                        iface.oldIfOutDiscards = IfOutDiscards
                        iface.oldIfOutErrors = IfOutErrors
                        iface.oldIfOutNUcastPkts = IfOutNUcastPkts
                        iface.oldIfOutOctets = IfOutOctets
                        iface.oldIfOutQlen = IfOutQLen
                        iface.oldIfOutUcastPkts = IfOutUcastPkts
                        ' RunFirstTime is cleared only on a good seed, so only then does the next
                        ' call compute deltas against these baselines.
                        iface.RunFirstTime = False

                        statisticsRow = New DbQueueData
                        statisticsRow.CreateSNMPStatistics = True
                        statisticsRow.SNMPDevice = INET_ATON(IPAddress)
                        statisticsRow.SNMPTimeCollected = datimeFunctions.DateToUtc(timecollected.Month, timecollected.Day, timecollected.ToLongTimeString, timecollected.Year)
                        statisticsRow.SNMPInterfaceID = IfInterface
                        statisticsRow.SNMPIfInbps = 0
                        statisticsRow.SNMPIfInBytes = 0
                        statisticsRow.SNMPIfOutbps = 0
                        statisticsRow.SNMPIfOutBytes = 0
                        statisticsRow.SNMPIfInUcastPkts = 0
                        statisticsRow.SNMPIfInNUcastPkts = 0
                        statisticsRow.SNMPIfInDiscards = 0
                        statisticsRow.SNMPIfInErrors = 0
                        statisticsRow.SNMPIfInUnknownProtos = 0
                        statisticsRow.SNMPIfOutUcastPkts = 0
                        statisticsRow.SNMPIfOutNUcastPkts = 0
                        statisticsRow.SNMPIfOutDiscards = 0
                        statisticsRow.SNMPIfOutErrors = 0
                        statisticsRow.SNMPIfOutQlen = 0
                        statisticsRow.SNMPIfLoss = 0
                        statisticsRow.SNMPInterfaceType = InterfaceType

                        ServerDBlog.PutToDBQueue(statisticsRow)
                        ' InBytesDelta and OutBytesDelta are still 0 at this point, so the
                        ' interface rate is written as 0 while seeding.
                        ServerDBlog.SNMP_UpdateInterface_ifInbps_ifOutbps(INET_ATON(ipaddress), IfInterface, InterfaceType, InBytesDelta, OutBytesDelta)
                    End If

                End If
                ' Save the SNMP status to the interface table
                Try

                    ' This runs after every branch for a matched interface, whether the poll
                    ' failed or not. The status arguments are copied onto iface before being
                    ' written out.
                    ifAdminStatusNow = ifAdminStatus
                    ifOperStatusNow = ifOperStatus
                    ifLastChangeNow = ifLastChange
                    ifSpeedNow = IfSpeed
                    iface.oldifAdminStatus = ifAdminStatusNow
                    iface.oldifOperStatus = ifOperStatusNow
                    iface.oldifLastChange = ifLastChangeNow
                    iface.oldifSpeed = ifSpeedNow

                    ' Failed here also covers an out-of-sequence poll found above. In that case
                    ' StatusText and 0 are written instead of "Ok" and 1.
                    If Failed = True Then
                        ServerDBlog.SNMP_UpdateInterface_Status(INET_ATON(IPAddress), IfInterface, ifAdminStatusNow, ifOperStatusNow, ifLastChangeNow, StatusText, 0, InterfaceType, ifSpeedNow)

                    Else
                        ServerDBlog.SNMP_UpdateInterface_Status(INET_ATON(IPAddress), IfInterface, ifAdminStatusNow, ifOperStatusNow, ifLastChangeNow, "Ok", 1, InterfaceType, ifSpeedNow)

                    End If

                Catch ex As Exception
                    RaiseEvent WriteToErrorLog("SaveSNMPInOutAllCounters - WriteToLog" & IPAddress & " Interface - UpdateInterface_Status " & IfInterface & " ", ex.Message)
                End Try


            End If


        Catch ex As Exception
            ' Any exception the inner handlers do not catch ends the call here. It is logged with
            ' the device address only, without the interface number.
            RaiseEvent WriteToErrorLog("SaveSNMPInOutAllCounters " & IPAddress, ex.Message)
        Finally
            ' This runs on every exit, including after a logged exception.
            iface = Nothing
            statisticsRow = Nothing

        End Try
    End Sub

End Class
