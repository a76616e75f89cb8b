' Turns WMI readings into monitor status. One method copies process figures that were already
' gathered onto a monitor. The other queries a performance class named by the monitor's OID and
' computes a value according to the counter's type. Both methods write status, status text and
' text value onto the SNMPMonitorConfiguration they are given, announce the change through
' UpdateMonitor and WriteMonitorData, and report exceptions through WMIError together with
' mServer. Rate-style counters need two polls: the first stores a counter and timestamp baseline
' on the monitor and sets RunFirstTime, and later polls take differences against that baseline.
Imports System.Management
Imports PelbeVel

Partial Public Class WMIClass

    ''' <summary>
    ''' Copies one process sample onto the monitor and marks the monitor OK when the process is
    ''' running, or Warning when it is not; the result travels only through the monitor object and
    ''' the raised events.
    ''' </summary>
    Public Sub SaveWMIPerFormattedProcessData(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration, ByVal ProcessData As PelbeVel.WMI_ProcessData)

        Try

            ' A Nothing sample leaves the monitor untouched and raises no events at all.
            If IsNothing(ProcessData) = False Then

                ' Only the stopped branch uses this new object, so a stopped process replaces the
                ' monitor's stored figures with an empty sample that carries just response time
                ' and loss.
                Dim MonitorData As New PelbeVel.WMI_ProcessData
                If ProcessData.ProcessRunning = True Then

                    ' Reusing the monitor's existing ProcessMonitorData means its fields are
                    ' overwritten in place rather than replaced by a new object.
                    If IsNothing(Monitor.ProcessMonitorData) = True Then
                        MonitorData = New PelbeVel.WMI_ProcessData
                    Else
                        MonitorData = Monitor.ProcessMonitorData
                    End If

                    If ProcessData.ProcessID > 0 And MonitorData.ProcessID > 0 Then
                        If ProcessData.ProcessID <> MonitorData.ProcessID Then
                            MonitorData.ProcessID = ProcessData.ProcessID
                        End If
                    End If

                    ' Every figure is copied unconditionally, so zero values in the sample also
                    ' reach the monitor.
                    MonitorData.ProcessID = ProcessData.ProcessID
                    MonitorData.CPUPercent = ProcessData.CPUPercent
                    MonitorData.MemUsage = ProcessData.MemUsage
                    MonitorData.MemUsagePercent = ProcessData.MemUsagePercent
                    MonitorData.PageFileUsage = ProcessData.PageFileUsage
                    MonitorData.PageFileUsagePercent = ProcessData.PageFileUsagePercent
                    MonitorData.VirtualMemUsage = ProcessData.VirtualMemUsage
                    MonitorData.VirtualMemUsagePercent = ProcessData.VirtualMemUsagePercent
                    MonitorData.ResponseTime = ProcessData.ResponseTime
                    MonitorData.CPUTime = ProcessData.CPUTime
                    MonitorData.Timestamp_Sys100NS = ProcessData.Timestamp_Sys100NS
                    MonitorData.Loss = ProcessData.Loss

                    Monitor.ProcessMonitorData = MonitorData
                    ' Status 1 pairs with the text "OK"; the stopped branch below uses 2 with
                    ' "Warning".
                    Monitor.Status = 1
                    Monitor.StatusText = "OK"
                    ' Built from the three percentages, for example CPU 12, memory 30 and page
                    ' file 5 give "Running - CPU : 12 Mem : 30 PageFile : 5".
                    Monitor.LastTextValue = "Running - CPU : " & Monitor.ProcessMonitorData.CPUPercent & " Mem : " & Monitor.ProcessMonitorData.MemUsagePercent & " PageFile : " & Monitor.ProcessMonitorData.PageFileUsagePercent

                    ' Writes one console line per sample, with the fields separated by spaces and
                    ' ended by the response time.
                    Console.Write("PerFormmatted : ")
                    Console.Write("ProcessID : " & Monitor.ProcessMonitorData.ProcessID)
                    Console.Write(" CPUUsage % : " & Monitor.ProcessMonitorData.CPUPercent)

                    Console.Write(" MemUsage : " & Monitor.ProcessMonitorData.MemUsage)
                    Console.Write(" MemUsage % : " & Monitor.ProcessMonitorData.MemUsagePercent)

                    Console.Write(" PageFile Usage : " & Monitor.ProcessMonitorData.PageFileUsage)
                    Console.Write(" PageFile Usage % :" & Monitor.ProcessMonitorData.PageFileUsagePercent)

                    Console.Write(" Virtual MemUsage : " & Monitor.ProcessMonitorData.VirtualMemUsage)
                    Console.Write(" Virtual MemUsage % :" & Monitor.ProcessMonitorData.VirtualMemUsagePercent)

                    Console.WriteLine(" Response Time " & Monitor.ProcessMonitorData.ResponseTime & " ms")

                    ' Both events fire only after every field and status value is set, so handlers
                    ' see a complete sample.
                    RaiseEvent UpdateMonitor(Monitor)
                    RaiseEvent WriteMonitorData(Monitor)
                Else
                    'process ariu alullanmyapir
                    MonitorData.RunFirstTime = False
                    ' Clearing RunFirstTime on the monitor makes the next
                    ' WMIgetDataFromClassAndInstance poll on this monitor take a new baseline
                    ' instead of diffing against stale values.
                    Monitor.RunFirstTime = False
                    MonitorData.ResponseTime = ProcessData.ResponseTime
                    MonitorData.Loss = ProcessData.Loss
                    Monitor.ProcessMonitorData = MonitorData
                    Monitor.Status = 2
                    Monitor.StatusText = "Warning"
                    Monitor.LastTextValue = "Process Stopped"
                    RaiseEvent UpdateMonitor(Monitor)
                    RaiseEvent WriteMonitorData(Monitor)

                End If
            End If


        Catch ex As Exception
            ' Errors carry the monitor and the "PROCESS_ERROR" tag so that handlers can tell them
            ' apart from query errors.
            RaiseEvent WMIError(mServer, "PROCESS_ERROR", Monitor, "Error in SaveWMIPerFormattedProcessData " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when a query returned at least one object and it was processed, and False on a
    ''' malformed OID, an empty result or any exception; the reading itself is delivered through the
    ''' monitor's fields and the events.
    ''' </summary>
    Public Function WMIgetDataFromClassAndInstance(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration) As Boolean

        Dim Result = False

        Try

            'Peformance monitor egyedi OID kepzese:
            ' Win32_PerfFormattedData_PerfOS_Memory (klassnev) | AvailableMBytes (counter neve) |  Total (darabos instance neve, ha eletszeru nincs)
            Dim OID As String = Monitor.OID

            Dim oStopwatch = New Stopwatch
            Dim ResponseTime As Integer = 0

            ' For example "ClassName|Counter" splits into two parts and queries the whole class,
            ' while "ClassName|Counter|Inst" splits into three and filters on Name.
            Dim oparams() As String = Split(OID, "|")
            ' An OID with fewer than two parts raises no event and simply yields False.
            If oparams.Length >= 2 Then


                Dim oSearchQuery = New ObjectQuery

                If oparams.Length = 3 Then

                    ' The instance part is passed through checkWMIInstanceString before it is
                    ' placed inside the single quotes of the WQL where clause.
                    oSearchQuery.QueryString = "Select * from " & oparams(0) & " where Name = '" & checkWMIInstanceString(oparams(2)) & "'"
                ElseIf oparams.Length = 2 Then
                    oSearchQuery.QueryString = "Select * from " & oparams(0)
                End If

                ' The query runs against the class's shared mgmtScope, so the connection set up
                ' elsewhere in the class must exist before this call.
                Using oSearcher As New ManagementObjectSearcher(mgmtScope, oSearchQuery)

                Dim ManagementObjectCollection As ManagementObjectCollection

                'a query mereset meresevel
                oStopwatch.Reset()
                'inditas:
                oStopwatch.Start()
                ' The stopwatch brackets only this Get call, so ResponseTime measures the query
                ' and not the processing that follows.
                ManagementObjectCollection = oSearcher.Get()
                'megalv

                oStopwatch.Stop()
                ' ElapsedMilliseconds is narrowed to Integer here and stored on the monitor only
                ' in the empty-result and normal paths.
                ResponseTime = oStopwatch.ElapsedMilliseconds
                Using ManagementObjectCollection

                ' An empty result is reported as status 0 with "WARNING"; returning here still
                ' disposes the collection and the searcher through their Using blocks.
                If ManagementObjectCollection.Count() = 0 Then
                    Monitor.Status = 0
                    Monitor.StatusText = "WARNING"
                    Monitor.LastValue = 0
                    Monitor.LastTextValue = "No data returned"
                    Monitor.ResponseTime = ResponseTime
                    RaiseEvent UpdateMonitor(Monitor)
                    RaiseEvent WriteMonitorData(Monitor)
                    Return False
                End If


                ' The counter property named by the second OID part must exist on the returned
                ' object, or the Item lookups below throw and the catch reports the error.
                For Each currentPerformanceMonitorObject As ManagementObject In ManagementObjectCollection
                    ' First pass: only the baseline is recorded, because a rate cannot be computed
                    ' from a single sample.
                    If Monitor.RunFirstTime = False Then

                        ' The counter type is read from the object's properties through
                        ' returnCounterTypeByClassName and converted to Long for matching; a type
                        ' with no matching case stores no baseline but is still marked as started
                        ' below.
                        Select Case CLng(returnCounterTypeByClassName(currentPerformanceMonitorObject.Properties, oparams(1)))

                            ' Types that are shown directly set LastValue here, but that value is
                            ' overwritten with 0 after the Select.
                            Case 65536
                                Monitor.LastValue = currentPerformanceMonitorObject.Item(oparams(1))
                            Case 65792
                                Monitor.LastValue = currentPerformanceMonitorObject.Item(oparams(1))
                            ' For this group the denominator baseline is Timestamp_Sys100NS, which
                            ' matches the timestamp used in the second-pass formulas.
                            Case 5571840
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item("Timestamp_Sys100NS")
                            Case 558957824
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item("Timestamp_Sys100NS")
                            Case 542180608
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item("Timestamp_Sys100NS")
                            ' These types store Timestamp_PerfTime, because their second-pass
                            ' formula converts the tick difference to seconds with
                            ' Frequency_PerfTime.
                            Case 272696320
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item("Timestamp_PerfTime")
                            Case 272696576
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item("Timestamp_PerfTime")
                            ' Only the counter is stored, because the second pass for this type
                            ' divides by the current base property and not by a difference.
                            Case 537003008
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                            Case 542573824
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item("Timestamp_Sys100NS")
                            Case 805438464
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item("Timestamp_PerfTime")
                            ' The companion "_Base" property is kept in OldTimestampValue, because
                            ' the second pass divides by the change in that base and not by time.
                            Case 1073874176
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item(oparams(1) & "_Base")
                            Case 1073939458
                                Monitor.LastValue = currentPerformanceMonitorObject.Item(oparams(1))
                            Case 1073939459
                                Monitor.LastValue = currentPerformanceMonitorObject.Item(oparams(1))
                            Case 1073939712
                                Monitor.OldCounterValue = currentPerformanceMonitorObject.Item(oparams(1))
                                Monitor.OldTimestampValue = currentPerformanceMonitorObject.Item("Timestamp_PerfTime")
                        End Select

                        ' After the first pass every type shows 0 with "Calculating"; only
                        ' UpdateMonitor is raised, so this placeholder is not sent to
                        ' WriteMonitorData.
                        Monitor.RunFirstTime = True
                        Monitor.Status = 1
                        Monitor.StatusText = "OK"
                        Monitor.LastValue = 0
                        Monitor.LastTextValue = "Calculating"

                        RaiseEvent UpdateMonitor(Monitor)

                    Else

                        If Monitor.RunFirstTime = True Then


                            Dim DisplayValue As Double
                            Dim TimestampValue As Double
                            Dim Frequency_PerfTimeValue As Double

                            returnDefaultScaleByClassName(currentPerformanceMonitorObject.Properties, oparams(1))

                            ' Each case reads the current sample, computes LastValue from it and
                            ' the stored baseline, and where a baseline is kept it moves that
                            ' baseline forward for the next poll. If the stored and current
                            ' timestamps are equal, the Double division does not throw but yields
                            ' Infinity or NaN.
                            Select Case CLng(returnCounterTypeByClassName(currentPerformanceMonitorObject.Properties, oparams(1)))

                                Case 65536

                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))

                                    Monitor.LastValue = DisplayValue
                                Case 65792

                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))

                                    Monitor.LastValue = DisplayValue
                                Case 5571840

                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))

                                    TimestampValue = currentPerformanceMonitorObject.Item("Timestamp_Sys100NS")
                                    Dim Frequency_Sys100NSValue As Double = currentPerformanceMonitorObject.Item("Frequency_Sys100NS")

                                    ' Counter change divided by the Sys100NS tick change, with no
                                    ' further scaling applied.
                                    Monitor.LastValue = ((DisplayValue - Monitor.OldCounterValue) / (TimestampValue - Monitor.OldTimestampValue))
                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue

                                Case 558957824
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))

                                    TimestampValue = currentPerformanceMonitorObject.Item("Timestamp_Sys100NS")

                                    ' An inverted percentage: a counter change of 500,000 over
                                    ' 1,000,000 ticks gives (1 - 0.5) * 100 = 50.
                                    Monitor.LastValue = (1 - (DisplayValue - Monitor.OldCounterValue) / (TimestampValue - Monitor.OldTimestampValue)) * 100
                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue
                                Case 542180608
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))

                                    TimestampValue = currentPerformanceMonitorObject.Item("Timestamp_Sys100NS")

                                    ' A direct percentage: a counter change of 250,000 over
                                    ' 1,000,000 ticks gives 25.
                                    Monitor.LastValue = ((DisplayValue - Monitor.OldCounterValue) / (TimestampValue - Monitor.OldTimestampValue)) * 100

                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue
                                Case 272696320
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    TimestampValue = currentPerformanceMonitorObject.Item("Timestamp_PerfTime")
                                    Frequency_PerfTimeValue = currentPerformanceMonitorObject.Item("Frequency_PerfTime")
                                    ' A per-second rate: a change of 200 over 20,000,000 ticks at
                                    ' a frequency of 10,000,000 is 200 / 2 s = 100.
                                    Monitor.LastValue = ((DisplayValue - Monitor.OldCounterValue) / ((TimestampValue - Monitor.OldTimestampValue) / Frequency_PerfTimeValue))
                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue
                                Case 272696576
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    TimestampValue = currentPerformanceMonitorObject.Item("Timestamp_PerfTime")
                                    Frequency_PerfTimeValue = currentPerformanceMonitorObject.Item("Frequency_PerfTime")
                                    Monitor.LastValue = ((DisplayValue - Monitor.OldCounterValue) / ((TimestampValue - Monitor.OldTimestampValue) / Frequency_PerfTimeValue))
                                    Monitor.LastTextValue = Monitor.LastValue
                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue
                                Case 537003008
                                    ' This type is a ratio within one sample, so the current base
                                    ' property is the denominator; a value of 25 against a base of
                                    ' 200 gives 12.5.
                                    Dim BaseValue As Double = currentPerformanceMonitorObject.Item(oparams(1) & "_Base")
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    Monitor.LastValue = (100 * DisplayValue) / BaseValue
                                    Monitor.LastTextValue = Monitor.LastValue.ToString
                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue
                                Case 542573824
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    TimestampValue = currentPerformanceMonitorObject.Item("Timestamp_Sys100NS")

                                    ' The same counter-over-tick ratio as the first Sys100NS case,
                                    ' without the * 100.
                                    Monitor.LastValue = (DisplayValue - Monitor.OldCounterValue) / (TimestampValue - Monitor.OldTimestampValue)

                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue
                                Case 805438464
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    TimestampValue = currentPerformanceMonitorObject.Item("Timestamp_PerfTime")
                                    Frequency_PerfTimeValue = currentPerformanceMonitorObject.Item("Frequency_PerfTime")

                                    ' Elapsed seconds divided by the count change: 30,000,000
                                    ' ticks at 10,000,000 is 3 s, and with a count change of 6
                                    ' this gives 0.5.
                                    Monitor.LastValue = (CType(TimestampValue - Monitor.OldTimestampValue, Double) / Frequency_PerfTimeValue) / (DisplayValue - Monitor.OldCounterValue)

                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue
                                Case 1073874176
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    TimestampValue = currentPerformanceMonitorObject.Item(oparams(1) & "_Base")


                                    ' Counter change divided by the change in its "_Base"
                                    ' property: 40 over 80 gives 0.5.
                                    Monitor.LastValue = ((DisplayValue - Monitor.OldCounterValue) / (CType(TimestampValue, Double) - Monitor.OldTimestampValue))

                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue
                                Case 1073939458
                                    ' Shown as read, with no baseline involved.
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    Monitor.LastValue = DisplayValue
                                Case 1073939459
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    Monitor.LastValue = DisplayValue
                                Case 1073939712
                                    DisplayValue = currentPerformanceMonitorObject.Item(oparams(1))
                                    TimestampValue = currentPerformanceMonitorObject.Item("Timestamp_PerfTime")

                                    ' Shown as read, but the baseline is still advanced, which
                                    ' keeps the stored values current for this type.
                                    Monitor.LastValue = DisplayValue
                                    Monitor.OldCounterValue = DisplayValue
                                    Monitor.OldTimestampValue = TimestampValue

                            End Select


                            Monitor.Status = 1
                            Monitor.StatusText = "OK"
                            ' This overwrites any text set in the cases above with the value
                            ' followed by the monitor's Legend, for example "50 %".
                            Monitor.LastTextValue = Monitor.LastValue.ToString & " " & Monitor.Legend
                            Monitor.ResponseTime = ResponseTime

                            RaiseEvent UpdateMonitor(Monitor)
                            ' Unlike the first pass, computed readings are also passed to
                            ' WriteMonitorData.
                            RaiseEvent WriteMonitorData(Monitor)

                        End If

                    End If

                    ' The monitor keeps one value and one baseline, so only the first instance
                    ' returned is read, and each poll is diffed against that instance's last sample.
                    Exit For
                Next
                End Using
                End Using

                ' Reached only after a non-empty result has been processed, whether that poll
                ' stored a baseline or computed a reading.
                Result = True

            Else

                Result = False

            End If

        Catch ex As Exception
            ' This error event carries Nothing instead of the monitor, so the device and OID
            ' appear only inside the message text.
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in getDataFromClassAndInstance " & Monitor.Device & " " & Monitor.OID & " : " & ex.Message.ToString())
            Result = False
        End Try


        Return Result


    End Function

End Class
