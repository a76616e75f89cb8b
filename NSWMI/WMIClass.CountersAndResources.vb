' Polls WMI through the shared mgmtScope: one method turns a monitor's pipe-separated OID into a
' query, reads one property and derives a value according to that property's counter-type
' qualifier, while the others fetch processor load, disk space and memory figures, or list
' processors and logical disks as new monitor entries. The counter path keeps state between calls
' in the monitor itself. The first poll stores a baseline in OldCounterValue and OldTimestampValue
' and sets RunFirstTime; each later poll diffs against that baseline and then replaces it, so the
' same monitor object has to be passed back on every poll. Errors end up either in the returned
' monitor's Status and StatusText or in the WMIError event, with a fallback return value.
Imports System.Management

Partial Public Class WMIClass

    ''' <summary>
    ''' Returns the same Monitor it was given, updated in place. The OID is split on '|' into class,
    ''' property and an optional instance name, and the property part names both the value read and
    ''' the qualifiers looked up. With four or more parts no query string is set.
    ''' </summary>
    Public Function WMIgetDataFromClassAndInstanceReturnMonitor(ByVal Monitor As PelbeVel.SNMPMonitorConfiguration) As PelbeVel.SNMPMonitorConfiguration
        Try
            Dim mco As ManagementObjectCollection
            Dim newTimestampValue As Double
            Dim newcounterValue As Double
            Dim newFrequency As Double
            Dim OIDStr As String = Monitor.OID
            Dim sw As New Stopwatch
            Dim resp As Integer = 0
            Dim procAr() As String = Split(OIDStr, "|")
            If procAr.Length >= 2 Then
                Dim queryC As New ObjectQuery()
                If procAr.Length = 3 Then
                    ' The third part is passed through checkWMIInstanceString and placed inside
                    ' single quotes as the Name filter, so only instances with that exact Name
                    ' come back.
                    queryC.QueryString = "Select * from " & procAr(0) & " where Name = '" & checkWMIInstanceString(procAr(2)) & "'"
                ElseIf procAr.Length = 2 Then
                    ' With two parts, all columns are selected too, because the rate cases read the
                    ' timestamps and frequencies by name and some cases read the "_Base" companion.
                    queryC.QueryString = "Select * from " & procAr(0)
                End If
                Using mso As New Management.ManagementObjectSearcher(mgmtScope, queryC)
                ' Only the Get call is timed, so ResponseTime does not cover reading the
                ' properties below.
                sw.Reset()
                sw.Start()
                mco = mso.Get
                sw.Stop()
                Using mco
                resp = sw.ElapsedMilliseconds
                ' An empty result reports WARNING with value 0 but leaves RunFirstTime and any
                ' stored baseline as they were, so the next poll still diffs against the earlier
                ' sample.
                If mco.Count = 0 Then
                    Monitor.Status = 0
                    Monitor.StatusText = "WARNING"
                    Monitor.LastValue = 0
                    Monitor.LastTextValue = "No data returned"
                    Monitor.ResponseTime = resp
                    Return Monitor
                End If
                For Each mo As ManagementObject In mco
                    Dim CounterTpe As Long
                    Dim defaultScale As Integer
                    ' RunFirstTime means "baseline stored". The monitor keeps one value and one
                    ' baseline, so when several instances come back only the first is read, and
                    ' each poll is diffed against that same instance's previous sample.
                    If Not Monitor.RunFirstTime Then

                        ' The qualifier comes back as a String and is converted to Long here. If
                        ' the property or its counter-type qualifier is missing, the empty string
                        ' fails that conversion and the outer Catch reports the error.
                        CounterTpe = returnCounterTypeByClassName(mo.Properties, procAr(1))

                        ' On the first poll the raw types copy the value straight into LastValue,
                        ' and the rate types only record the counter plus the timestamp or base
                        ' that it will be diffed against. Types not listed set nothing here, yet
                        ' the baseline is still marked as stored.
                        Select Case CounterTpe
                            Case 65536
                                Monitor.LastValue = mo(procAr(1))
                            Case 65792
                                Monitor.LastValue = mo(procAr(1))
                            Case 5571840
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo("Timestamp_Sys100NS")
                            Case 558957824
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo("Timestamp_Sys100NS")
                            Case 542180608
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo("Timestamp_Sys100NS")
                            Case 272696320
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo("Timestamp_PerfTime")
                            Case 272696576
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo("Timestamp_PerfTime")
                            ' Only the counter is kept; on the second poll this type reads its
                            ' '_Base' value fresh and does not use the baseline.
                            Case 537003008
                                Monitor.OldCounterValue = mo(procAr(1))
                            Case 542573824
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo("Timestamp_Sys100NS")
                            Case 805438464
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo("Timestamp_PerfTime")
                            ' For this type the matching '_Base' property is stored in
                            ' OldTimestampValue, which its second-poll case relies on.
                            Case 1073874176
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo(procAr(1) & "_Base")
                            Case 1073939458
                                Monitor.LastValue = mo(procAr(1))
                            Case 1073939459
                                Monitor.LastValue = mo(procAr(1))
                            Case 1073939712
                                Monitor.OldCounterValue = mo(procAr(1))
                                Monitor.OldTimestampValue = mo("Timestamp_PerfTime")
                        End Select

                        Monitor.RunFirstTime = True
                        Monitor.Status = 1
                        Monitor.StatusText = "OK"
                        ' Raw counter types keep the value set above; the others report 0 until
                        ' the second poll.
                        Select Case CounterTpe
                            Case 65536, 65792, 1073939458, 1073939459
                                Monitor.LastTextValue = Monitor.LastValue.ToString & " " & Monitor.Legend
                            Case Else
                                Monitor.LastValue = 0
                                Monitor.LastTextValue = "Calculating"
                        End Select
                    Else
                        If Monitor.RunFirstTime Then

                            ' The counter type and default scale are looked up again on every poll
                            ' rather than cached on the monitor.
                            CounterTpe = returnCounterTypeByClassName(mo.Properties, procAr(1))
                            defaultScale = returnDefaultScaleByClassName(mo.Properties, procAr(1))
                            Select Case CounterTpe
                                Case 65536
                                    newcounterValue = mo(procAr(1))
                                    Monitor.LastValue = newcounterValue
                                Case 65792
                                    newcounterValue = mo(procAr(1))
                                    Monitor.LastValue = newcounterValue
                                Case 5571840
                                    newcounterValue = mo(procAr(1))
                                    newTimestampValue = mo("Timestamp_Sys100NS")
                                    newFrequency = mo("Frequency_Sys100NS")
                                    ' The change in the counter is divided by the change in
                                    ' Timestamp_Sys100NS. For example, a counter going from 1000
                                    ' to 3000 while the timestamp goes from 10,000,000 to
                                    ' 20,000,000 gives 2000 / 10,000,000 = 0.0002. The operands
                                    ' are Double, so an unchanged timestamp yields Infinity or NaN
                                    ' rather than an exception.
                                    Monitor.LastValue = ((newcounterValue - Monitor.OldCounterValue) / (newTimestampValue - Monitor.OldTimestampValue))
                                    ' Each rate case replaces the baseline after computing, so the
                                    ' next poll measures only the interval since this one.
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 558957824
                                    newcounterValue = mo(procAr(1))
                                    newTimestampValue = mo("Timestamp_Sys100NS")
                                    ' Inverted percentage: if the counter rises 7,500,000 while
                                    ' the timestamp rises 10,000,000, the ratio 0.75 gives (1 -
                                    ' 0.75) * 100 = 25.
                                    Monitor.LastValue = (1 - ((newcounterValue - Monitor.OldCounterValue) / (newTimestampValue - Monitor.OldTimestampValue))) * 100
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 542180608
                                    newcounterValue = mo(procAr(1))
                                    newTimestampValue = mo("Timestamp_Sys100NS")
                                    ' The same ratio without inversion, so the numbers in the
                                    ' previous example give 75.
                                    Monitor.LastValue = ((newcounterValue - Monitor.OldCounterValue) / (newTimestampValue - Monitor.OldTimestampValue)) * 100
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 272696320
                                    newcounterValue = mo(procAr(1))
                                    newTimestampValue = mo("Timestamp_PerfTime")
                                    newFrequency = mo("Frequency_PerfTime")
                                    ' The elapsed ticks are divided by Frequency_PerfTime before
                                    ' dividing into the counter change. For example, a counter
                                    ' going from 500 to 1500 over 20,000,000 ticks at frequency
                                    ' 10,000,000 gives 1000 / 2 = 500.
                                    Monitor.LastValue = ((newcounterValue - Monitor.OldCounterValue) / ((newTimestampValue - Monitor.OldTimestampValue) / newFrequency))
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 272696576
                                    newcounterValue = mo(procAr(1))
                                    newTimestampValue = mo("Timestamp_PerfTime")
                                    newFrequency = mo("Frequency_PerfTime")
                                    Monitor.LastValue = ((newcounterValue - Monitor.OldCounterValue) / ((newTimestampValue - Monitor.OldTimestampValue) / newFrequency))
                                    Monitor.LastTextValue = Monitor.LastValue
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 537003008
                                    ' This is not a delta: it is 100 times the current value over
                                    ' its current '_Base' value, so 30 over 120 gives 25. A zero
                                    ' base yields Infinity or NaN.
                                    Dim newBase As Double = mo(procAr(1) & "_Base")
                                    newcounterValue = mo(procAr(1))
                                    Monitor.LastValue = (100 * newcounterValue) / newBase
                                    Monitor.LastTextValue = Monitor.LastValue.ToString
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 542573824
                                    newcounterValue = mo(procAr(1))
                                    newTimestampValue = mo("Timestamp_Sys100NS")
                                    Monitor.LastValue = ((newcounterValue - Monitor.OldCounterValue) / (newTimestampValue - Monitor.OldTimestampValue))
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 805438464
                                    newcounterValue = mo(procAr(1))
                                    newTimestampValue = mo("Timestamp_PerfTime")
                                    newFrequency = mo("Frequency_PerfTime")
                                    ' This is the inverse of the rate above, with elapsed time
                                    ' over counter change. For example, 20,000,000 ticks at
                                    ' frequency 10,000,000 over a counter change of 4 gives 2 / 4
                                    ' = 0.5.
                                    Monitor.LastValue = ((newTimestampValue - Monitor.OldTimestampValue) / newFrequency) / (newcounterValue - Monitor.OldCounterValue)
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 1073874176
                                    newcounterValue = mo(procAr(1))
                                    ' For example, a counter going from 600 to 900 while the base
                                    ' goes from 10 to 13 gives 300 / 3 = 100.
                                    newTimestampValue = mo(procAr(1) & "_Base")
                                    ' The delta is divided by the change in the matching "_Base"
                                    ' value, which is kept in the timestamp field.
                                    Monitor.LastValue = (newcounterValue - Monitor.OldCounterValue) / (newTimestampValue - Monitor.OldTimestampValue)
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                                Case 1073939458
                                    newcounterValue = mo(procAr(1))
                                    Monitor.LastValue = newcounterValue
                                Case 1073939459
                                    newcounterValue = mo(procAr(1))
                                    Monitor.LastValue = newcounterValue
                                Case 1073939712
                                    newcounterValue = mo(procAr(1))
                                    newTimestampValue = mo("Timestamp_PerfTime")
                                    ' A base counter is reported as its raw value.
                                    Monitor.LastValue = newcounterValue
                                    Monitor.OldCounterValue = newcounterValue
                                    Monitor.OldTimestampValue = newTimestampValue
                            End Select
                            ' The text is rebuilt from LastValue and Legend after every counter
                            ' type, replacing any text set inside the cases above.
                            Monitor.Status = 1
                            Monitor.StatusText = "OK"
                            Monitor.LastTextValue = Monitor.LastValue.ToString & " " & Monitor.Legend
                            Monitor.ResponseTime = resp
                        End If
                    End If
                    ' Leaving the loop here still disposes the collection and the searcher,
                    ' because the Using blocks run when the Return below exits them.
                    Exit For
                Next
                Return Monitor
                End Using
                End Using
            Else
                ' With fewer than two OID parts nothing is queried and the monitor comes back
                ' unchanged.
                Return Monitor
            End If
        Catch ex As Exception
            ' A failure sets status 0 and puts the device, OID and message in StatusText.
            ' LastValue and the stored baseline keep their previous values.
            Monitor.Status = 0
            Monitor.StatusText = "Error in getDataFromClassAndInstance " & Monitor.Device & " " & Monitor.OID & " : " & ex.Message.ToString
            Return Monitor
        End Try
    End Function

    ''' <summary>
    ''' Scans every property in collection order and returns the first counter-type qualifier found,
    ''' whichever property it belongs to. Only the exact spellings 'countertype' and 'CounterType'
    ''' match. It returns an empty string when nothing matches or on error, and an error also raises
    ''' WMIError.
    ''' </summary>
    Private Function returnCounterType(ByVal Props As System.Management.PropertyDataCollection) As String
        Try
            For Each Prop As PropertyData In Props
                For Each qual As QualifierData In Prop.Qualifiers
                    If qual.Name = "countertype" Or qual.Name = "CounterType" Then
                        Return qual.Value
                    End If
                Next
            Next
            Return ""
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in returnCounterType " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The same search, limited to the property whose name equals ClassName; the monitor path
    ''' passes the OID's property part here.
    ''' </summary>
    Private Function returnCounterTypeByClassName(ByVal Props As System.Management.PropertyDataCollection, ByVal ClassName As String) As String
        Try
            For Each Prop As PropertyData In Props
                If Prop.Name = ClassName Then
                    For Each qual As QualifierData In Prop.Qualifiers
                        If qual.Name = "countertype" Or qual.Name = "CounterType" Then
                            Return qual.Value
                        End If
                    Next
                End If
            Next
            Return ""
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in returnCounterType " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the first 'defaultscale' qualifier on any property, matched only in that lowercase
    ''' spelling. The result is 0 when the qualifier is absent or on error (with WMIError raised for
    ''' errors), so it cannot be told apart from a real scale of zero.
    ''' </summary>
    Private Function returnDefaultScale(ByVal Props As System.Management.PropertyDataCollection) As Integer
        Try
            For Each Prop As PropertyData In Props
                For Each qual As QualifierData In Prop.Qualifiers
                    If qual.Name = "defaultscale" Then
                        Return qual.Value
                    End If
                Next
            Next
            Return 0
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in returnDefaultScale " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The same lookup, restricted to the property named ClassName.
    ''' </summary>
    Private Function returnDefaultScaleByClassName(ByVal Props As System.Management.PropertyDataCollection, ByVal ClassName As String) As Integer
        Try
            For Each Prop As PropertyData In Props
                If Prop.Name = ClassName Then
                    For Each qual As QualifierData In Prop.Qualifiers
                        If qual.Name = "defaultscale" Then
                            Return qual.Value
                        End If
                    Next
                End If
            Next
            Return 0
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in returnDefaultScale " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Each processor instance overwrites cpuUsage, so with several processors the last one's
    ''' LoadPercentage is returned: readings of 10 then 30 give 30. When no instances come back the
    ''' result is 0.
    ''' </summary>
    Public Function WMIgetCPUUsage() As Long
        Dim queryC As ObjectQuery
        Try
            Dim cpuUsage As Long
            queryC = New ObjectQuery("Select LoadPercentage from Win32_Processor")
            Using mso = New ManagementObjectSearcher(mgmtScope, queryC)
                For Each mo As ManagementObject In mso.Get
                    cpuUsage = mo.Item("LoadPercentage")
                    ' Each enumerated object is disposed as soon as its value has been copied out.
                    mo.Dispose()
                Next
            End Using
            Return cpuUsage
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetCPUUsage " & ex.Message)
            ' Nothing converts to 0 for a Long, so an error also returns 0 after raising WMIError.
            Return Nothing
        Finally
            queryC = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns FreeSpace followed by Size, as Longs, for every disk whose Name matches. One match
    ''' therefore yields two items and no match yields an empty list; errors raise WMIError and
    ''' return Nothing.
    ''' </summary>
    Public Function WMIgetStorageSpace(ByVal StorageDrive As String) As ArrayList
        Dim freeSpace As New ArrayList
        Dim queryC As ObjectQuery
        Try
            ' Backslashes are doubled before quotes are escaped, so the backslash added in front
            ' of a quote is not doubled again: a'b becomes a\'b rather than a\\'b.
            queryC = New ObjectQuery("Select Name, FreeSpace, Size from Win32_Logicaldisk where name = '" & Replace(Replace(StorageDrive, "\", "\\"), "'", "\'") & "'")
            Using mso = New ManagementObjectSearcher(mgmtScope, queryC)
                For Each mo As ManagementObject In mso.Get
                    freeSpace.Add(CType(mo.Item("FreeSpace"), Long))
                    freeSpace.Add(CType(mo.Item("Size"), Long))
                    mo.Dispose()
                Next
            End Using
            Return freeSpace
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetStorageFreeSpace " & ex.Message)
            Return Nothing
        Finally
            queryC = Nothing
            ' The return value has already been taken when Finally runs, so clearing the local
            ' here does not affect the list the caller receives.
            freeSpace = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one new monitor configuration per processor, using DeviceID as both OID and
    ''' Description, with the WMI agent type and the processor monitor type, marked active. The OID
    ''' is a bare DeviceID with no '|' parts. On failure it raises WMIError and returns Nothing.
    ''' </summary>
    Public Function WMIgetHostResourcesCPU() As ArrayList
        Dim cpuList As ArrayList
        Try
            cpuList = New ArrayList
            Dim queryC As New ObjectQuery("Select DeviceID from Win32_Processor")
            Using mso As New ManagementObjectSearcher(mgmtScope, queryC)
            For Each mob As ManagementObject In mso.Get
                Dim smc As New PelbeVel.SNMPMonitorConfiguration
                smc.MonAgentType = PelbeVel.MonitorAgentType.WMI
                smc.MonType = PelbeVel.MonitorType.Proccessor
                smc.OID = mob("DeviceID").ToString
                smc.Description = mob("DeviceID").ToString
                smc.Active = True
                cpuList.Add(smc)
            Next
            End Using
            Return cpuList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetHostResourcesCPU " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same pattern for logical disks that pass the MediaType filter, using the disk Name as OID
    ''' and Description and the storage monitor type.
    ''' </summary>
    Public Function WMIgetHostResourcesStorage() As ArrayList
        Dim storageList As ArrayList
        Try
            storageList = New ArrayList
            Dim queryC As New ObjectQuery("Select Name from Win32_LogicalDisk where MediaType=12")
            Using mso As New ManagementObjectSearcher(mgmtScope, queryC)
            For Each mob As ManagementObject In mso.Get
                Dim smc As New PelbeVel.SNMPMonitorConfiguration
                smc.MonAgentType = PelbeVel.MonitorAgentType.WMI
                smc.MonType = PelbeVel.MonitorType.Storage
                smc.OID = mob("Name").ToString
                smc.Description = mob("Name").ToString
                smc.Active = True
                storageList.Add(smc)
            Next
            End Using
            Return storageList
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetHostResourcesCPU " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Multiplies the reported TotalVisibleMemorySize by 1024 in Long arithmetic, so 8,388,608
    ''' becomes 8,589,934,592. If several instances come back the last one wins, and the result is 0
    ''' when none is returned or on error.
    ''' </summary>
    Public Function WMIgetTotalMemory() As Long
        Dim queryC As ObjectQuery
        Try
            Dim totalMemory As Long
            queryC = New ObjectQuery("Select TotalVisibleMemorySize from Win32_OperatingSystem")
            Using mso = New ManagementObjectSearcher(mgmtScope, queryC)
                For Each mo As ManagementObject In mso.Get
                    totalMemory = CType(mo.Item("TotalVisibleMemorySize"), Long) * 1024
                    mo.Dispose()
                Next
            End Using
            Return totalMemory
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetTotalMemory " & ex.Message)
            Return 0
        Finally
            queryC = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The same scaling is applied to FreePhysicalMemory, so 2,097,152 becomes 2,147,483,648.
    ''' Errors raise WMIError and return 0.
    ''' </summary>
    Public Function WMIgetFreePhysicalMemory() As Long
        Dim queryC As ObjectQuery
        Try
            Dim freePhysicalMemory As Long
            queryC = New ObjectQuery("Select FreePhysicalMemory from Win32_OperatingSystem")
            Using mso = New ManagementObjectSearcher(mgmtScope, queryC)
                For Each mo As ManagementObject In mso.Get
                    freePhysicalMemory = CType(mo.Item("FreePhysicalMemory"), Long) * 1024
                    mo.Dispose()
                Next
            End Using
            Return freePhysicalMemory
        Catch ex As Exception
            RaiseEvent WMIError(mServer, "WMI_ERROR", Nothing, "Error in WMIgetFreePhysicalMemory " & ex.Message)
            Return 0
        Finally
            queryC = Nothing
        End Try
    End Function

End Class
