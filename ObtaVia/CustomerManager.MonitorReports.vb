' Builds time-bounded SNMP report results for one device: interface unicast and non-unicast
' traffic, monitor data and availability, storage availability and usage, and CPU usage, plus an
' HTTP check. Most report methods follow the same path. They open the report definition
' collection, find a definition by its key, and fill in its time window and device filter from
' SetPredefinedReportTime and INET_ATON. They then replace the angle-bracket placeholders in the
' definition's SQLQuery, run the query through GetDataset, and return the definition with the
' resulting data attached. The hourly availability method writes its SQL inline instead of using a
' definition. The HTTP check routes by device settings to either the agent service or a direct
' network test.
Imports FGMonitorManagerInterface.FGMonitorManagerInterface
Imports FGServerCommGeneral.FGServerCInt
Imports PelbeVel
Imports PelbeVel.FGConst
Imports PelbeVel.General
Imports PelbeVel.mdSyslogFunctions
Imports PelbeVel.Defaults
Imports PelbeVel.mdDefaults
Imports PelbeVel.mdGeneral
Imports PelbeVel.FGSNMPDefaults
imports PelbeVel.mdFGCMD
Imports PelbeVel.FGColor
Imports NSSnmpInfo.FGSNMPCore
Imports NSWMI.FGWMI
Imports NSPIXActions
Imports PelbeVel.CMDExecuter
Imports PelbeVel.FGAgentTasks.Tasks
Imports PelbeVel.FGAgentCommands
Imports FGReport.FGReport
Imports NSMSTeams
Imports FGAlerter
Imports NSslackClient
Imports RedFishApiStandard.FGRedFish
Imports nsvmware
Partial Friend Class CustomerManager

        Inherits MarshalByRefObject
        Implements ISyslogServerManager

        ''' <summary>
        ''' Returns the unicast interface statistics report for one device and interface, or Nothing
        ''' when the definition is missing or any step throws.
        ''' </summary>
        Public Function getInterfaceUnicast(Device As String, InterfaceID As Integer, InterfaceType As SNMP_InterfaceType, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As Date = Nothing) As ReportData Implements ISyslogServerManager.getInterfaceUnicast
            Dim ra As ReportDataCollection = New ReportDataCollection()
            Dim ret As ReportData = New ReportData()
            Dim t As ReportTime = New ReportTime()
            Dim ds As DataSetData = New DataSetData()
            ' Stays 0 unless one of the branches below assigns it, and Find returns -1 for a
            ' missing key, which the check below relies on.
            Dim reportIndex As Integer
            Dim interfaceTypeFilter As String = ""
            Try
                ra = OpenReportDataCollection()
                ' All three interface types look up the same report definition, and the type is
                ' applied later as a SQL filter. A type other than 0, 1 or 2 leaves reportIndex at its
                ' default of 0, so the first definition in the collection is used.
                If InterfaceType = PelbeVel.SNMP_InterfaceType.Interface Then
                    reportIndex = ra.Find("SNMP_INTERFACE_STATISTICS_UNICAST")
                ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.VLANinterface Then
                    reportIndex = ra.Find("SNMP_INTERFACE_STATISTICS_UNICAST")
                ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.Tunnel Then
                    reportIndex = ra.Find("SNMP_INTERFACE_STATISTICS_UNICAST")
                End If
                ' When the definition is not found the If body is skipped and the function ends
                ' without an explicit Return, so the caller gets Nothing, the same as on an
                ' exception.
                If Not reportIndex = -1 Then
                    ret = ra(reportIndex)
                    ' The time window must be computed before any placeholder substitution,
                    ' because SQLFromTime and SQLToTime are copied from it and then spliced into
                    ' the query text.
                    t = SetPredefinedReportTime(TimeRange, Time)
                    ret.SQLToTime = t.TimeTo
                    ret.SQLFromTime = t.TimeFrom
                    ret.FromDateTime = t.TimeFromText
                    ret.ToDateTime = t.TimeToText
                    ' Every report method in this class sets the same count-query marker before
                    ' running GetDataset.
                    ret.SQLCountQuery = "NOCOUNT"
                    ' The leading and trailing spaces let the fragment drop into the query
                    ' wherever <VIEWSQLDEVICE> appears without merging with neighbouring SQL
                    ' tokens.
                    ret.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                    ret.SNMPInterface = InterfaceID
                    ret.InterfaceType = InterfaceType
                    ' The enum is converted to its integer value, so a type whose value is 2
                    ' produces the fragment " and (Interfacetype = 2)".
                    interfaceTypeFilter = " and (Interfacetype = " & CInt(ret.InterfaceType) & ")"
                    ' VB Replace substitutes every occurrence of the placeholder. A definition
                    ' that lacks a placeholder is returned unchanged, so only the placeholders the
                    ' stored SQL actually contains have any effect.
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACETYPE>", interfaceTypeFilter)
                    ' The integer interface ID is converted implicitly to text here. With
                    ' InterfaceID 5, every <SNMPINTERFACEID> becomes 5.
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACEID>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLFROMTIME>", ret.SQLFromTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLTOTIME>", ret.SQLToTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLDEVICE>", ret.DeviceSelection)
                    ' The substitutions above must all be finished first, because GetDataset
                    ' receives the fully expanded SQL text and the remaining arguments are fixed
                    ' as zeros and empty strings in every call in this class.
                    ds = GetDataset(ret.SQLQuery, 0, 0, "", "", "")
                    ret.Data = ds
                    ' The value to return is fixed at this point, so clearing ret in the Finally
                    ' block afterwards does not change what the caller receives.
                    Return ret
                End If
            Catch ex As Exception
                ' Errors from opening the collection, building the time window or running the
                ' query are not passed on; callers cannot tell a failure from a missing
                ' definition.
                Return Nothing
            Finally
                ' These assignments only release the local references; they run on every exit
                ' path, including after Return.
                ra = Nothing
                ret = Nothing
                t = Nothing
                ds = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same flow as getInterfaceUnicast, but it looks up the non-unicast statistics definition.
        ''' </summary>
        Public Function getInterfaceMulticast(Device As String, InterfaceID As Integer, InterfaceType As SNMP_InterfaceType, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As Date = Nothing) As ReportData Implements ISyslogServerManager.getInterfaceMulticast
            Dim ra As ReportDataCollection = New ReportDataCollection()
            Dim ret As ReportData = New ReportData()
            Dim t As ReportTime = New ReportTime()
            Dim ds As DataSetData = New DataSetData()
            Dim reportIndex As Integer
            Dim interfaceTypeFilter As String = ""
            Try
                ra = OpenReportDataCollection()
                ' All three interface types share the NUNICAST definition, and the type is applied
                ' later as a SQL filter. A type other than 0, 1 or 2 leaves reportIndex at 0, so the
                ' first definition in the collection is used.
                If InterfaceType = PelbeVel.SNMP_InterfaceType.Interface Then
                    reportIndex = ra.Find("SNMP_INTERFACE_STATISTICS_NUNICAST")
                ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.VLANinterface Then
                    reportIndex = ra.Find("SNMP_INTERFACE_STATISTICS_NUNICAST")
                ElseIf InterfaceType = PelbeVel.SNMP_InterfaceType.Tunnel Then
                    reportIndex = ra.Find("SNMP_INTERFACE_STATISTICS_NUNICAST")
                End If
                ' A missing NUNICAST definition makes Find return -1, and the function then falls
                ' through and returns Nothing.
                If Not reportIndex = -1 Then
                    ret = ra(reportIndex)
                    t = SetPredefinedReportTime(TimeRange, Time)
                    ret.SQLToTime = t.TimeTo
                    ret.SQLFromTime = t.TimeFrom
                    ret.FromDateTime = t.TimeFromText
                    ret.ToDateTime = t.TimeToText
                    ret.SQLCountQuery = "NOCOUNT"
                    ret.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                    ret.SNMPInterface = InterfaceID
                    ret.InterfaceType = InterfaceType
                    ' The type filter is built from ret.InterfaceType, which was just assigned
                    ' from the parameter, so it always reflects the caller's requested type.
                    interfaceTypeFilter = " and (Interfacetype = " & CInt(ret.InterfaceType) & ")"
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACETYPE>", interfaceTypeFilter)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACEID>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLFROMTIME>", ret.SQLFromTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLTOTIME>", ret.SQLToTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLDEVICE>", ret.DeviceSelection)
                    ds = GetDataset(ret.SQLQuery, 0, 0, "", "", "")
                    ret.Data = ds
                    Return ret
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                ra = Nothing
                ret = Nothing
                t = Nothing
                ds = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the SNMP_MONITOR report for one device and monitor. The monitor ID goes into the
        ''' field that the interface reports use for the interface ID.
        ''' </summary>
        Public Function getMonitorData(Device As String, MonitorID As Integer, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As Date = Nothing) As ReportData Implements ISyslogServerManager.getMonitorData
            Dim ra As ReportDataCollection = New ReportDataCollection()
            Dim ret As ReportData = New ReportData()
            Dim t As ReportTime = New ReportTime()
            Dim ds As DataSetData = New DataSetData()
            Dim reportIndex As Integer
            Dim interfaceTypeFilter As String = ""
            Try
                ra = OpenReportDataCollection()
                ' Only one definition key is used here, so there is no interface-type branching.
                reportIndex = ra.Find("SNMP_MONITOR")
                If Not reportIndex = -1 Then
                    ret = ra(reportIndex)
                    t = SetPredefinedReportTime(TimeRange, Time)
                    ret.SQLToTime = t.TimeTo
                    ret.SQLFromTime = t.TimeFrom
                    ret.FromDateTime = t.TimeFromText
                    ret.ToDateTime = t.TimeToText
                    ret.SQLCountQuery = "NOCOUNT"
                    ret.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                    ' Because MonitorID is stored in SNMPInterface, the <SNMPINTERFACEID>
                    ' placeholder below is filled with the monitor ID.
                    ret.SNMPInterface = MonitorID
                    interfaceTypeFilter = " and (Interfacetype = " & CInt(ret.InterfaceType) & ")"
                    ' Both the type placeholder and the ID placeholder are filled from
                    ' SNMPInterface, so with MonitorID 12 each of them becomes 12.
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACETYPE>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACEID>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLFROMTIME>", ret.SQLFromTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLTOTIME>", ret.SQLToTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLDEVICE>", ret.DeviceSelection)
                    ds = GetDataset(ret.SQLQuery, 0, 0, "", "", "")
                    ret.Data = ds
                    Return ret
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                ra = Nothing
                ret = Nothing
                t = Nothing
                ds = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the SNMP_MONITOR_AVAILABILITY report. It follows the same steps as
        ''' getMonitorData but fills no interface-type placeholder.
        ''' </summary>
        Public Function getMonitorAvailability(Device As String, MonitorID As Integer, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As Date = Nothing) As ReportData Implements ISyslogServerManager.getMonitorAvailability
            Dim ra As ReportDataCollection = New ReportDataCollection()
            Dim ret As ReportData = New ReportData()
            Dim t As ReportTime = New ReportTime()
            Dim ds As DataSetData = New DataSetData()
            Dim reportIndex As Integer
            Try
                ra = OpenReportDataCollection()
                ' The lookup key is matched by the collection's Find. A result of -1 skips the
                ' body, and the method returns Nothing.
                reportIndex = ra.Find("SNMP_MONITOR_AVAILABILITY")
                If Not reportIndex = -1 Then
                    ret = ra(reportIndex)
                    t = SetPredefinedReportTime(TimeRange, Time)
                    ret.SQLToTime = t.TimeTo
                    ret.SQLFromTime = t.TimeFrom
                    ret.FromDateTime = t.TimeFromText
                    ret.ToDateTime = t.TimeToText
                    ret.SQLCountQuery = "NOCOUNT"
                    ret.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                    ret.SNMPInterface = MonitorID
                    ' Only four placeholders are filled here, so any other placeholder in this
                    ' definition's SQL reaches GetDataset as literal text.
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACEID>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLFROMTIME>", ret.SQLFromTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLTOTIME>", ret.SQLToTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLDEVICE>", ret.DeviceSelection)
                    ds = GetDataset(ret.SQLQuery, 0, 0, "", "", "")
                    ret.Data = ds
                    Return ret
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                ra = Nothing
                ret = Nothing
                t = Nothing
                ds = Nothing
            End Try
        End Function

        Public Function getMonitorAvailabilityByHours() Implements ISyslogServerManager.getMonitorAvailabilityByHours
            Try
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Returns one row per hour in the window in which the monitor recorded at least one
        ''' loss-free sample, each with Availability 100. It returns Nothing when the query yields
        ''' no data or fails.
        ''' </summary>
        Public Function getMonitorAvailabilityByHour(Device As String, MonitorID As Integer, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As Date = Nothing) As DataSet Implements ISyslogServerManager.getMonitorAvailabilityByHour
            Try
                Dim t As ReportTime
                ' Only the numeric TimeFrom and TimeTo are used. The query compares them directly
                ' with timecollected, which it treats as seconds since the Unix epoch.
                t = SetPredefinedReportTime(TimeRange, Time)
                ' Each timestamp is rebuilt from its day, month name, year and hour with ":00:00"
                ' appended, so a sample taken at 14:37:12 falls in the 14:00:00 bucket. Because
                ' the WHERE clause keeps only loss = 0, the CASE always yields 100. Grouping by
                ' hour and loss then collapses each qualifying hour to a single row, and hours
                ' with only lossy samples do not appear. The filter uses id = MonitorID, and the
                ' time bounds and ID are concatenated into the SQL text.
                Dim q As String = "select convert(datetime,datename(DAY,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(MONTH,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(YEAR,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(HOUR,DATEADD([second], timecollected, '1/1/1970')) + ':00:00') as 'Time of day', case when loss = 0 then 100 else 0 end as 'Availability' from snmpdata with (nolock) where timecollected between " & t.TimeFrom & " and " & t.TimeTo & " and id = " & MonitorID & " and loss = 0 group by convert(datetime,datename(DAY,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(MONTH,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(YEAR,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(HOUR,DATEADD([second], timecollected, '1/1/1970')) + ':00:00'), loss order by 'Time of day' asc"
                Dim ds As DataSetData = New DataSetData()
                ds = GetDataset(q, 0, 0, "", "", "")
                ' GetDataset's wrapper is returned only when it holds a DataSet. Otherwise the
                ' caller receives Nothing rather than an empty set.
                If Not IsNothing(ds.Data) Then
                    Return ds.Data
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the STORAGE_AVAILABILITY report for one device, with MonitorID filling the
        ''' interface-ID placeholder as in the monitor reports.
        ''' </summary>
        Public Function getStorageAvailability(Device As String, MonitorID As Integer, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As Date = Nothing) As ReportData Implements ISyslogServerManager.getStorageAvailability
            Dim ra As ReportDataCollection = New ReportDataCollection()
            Dim ret As ReportData = New ReportData()
            Dim t As ReportTime = New ReportTime()
            Dim ds As DataSetData = New DataSetData()
            Dim reportIndex As Integer
            Try
                ra = OpenReportDataCollection()
                ' Storage reports are found by their own keys but share the same placeholder set
                ' and substitution order as the monitor availability report.
                reportIndex = ra.Find("STORAGE_AVAILABILITY")
                If Not reportIndex = -1 Then
                    ret = ra(reportIndex)
                    t = SetPredefinedReportTime(TimeRange, Time)
                    ret.SQLToTime = t.TimeTo
                    ret.SQLFromTime = t.TimeFrom
                    ret.FromDateTime = t.TimeFromText
                    ret.ToDateTime = t.TimeToText
                    ret.SQLCountQuery = "NOCOUNT"
                    ret.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                    ret.SNMPInterface = MonitorID
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACEID>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLFROMTIME>", ret.SQLFromTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLTOTIME>", ret.SQLToTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLDEVICE>", ret.DeviceSelection)
                    ds = GetDataset(ret.SQLQuery, 0, 0, "", "", "")
                    ret.Data = ds
                    Return ret
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                ra = Nothing
                ret = Nothing
                t = Nothing
                ds = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the STORAGE_USAGE report. The steps match getStorageAvailability, and only the
        ''' definition key differs.
        ''' </summary>
        Public Function getStorageUsage(Device As String, MonitorID As Integer, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As Date = Nothing) As ReportData Implements ISyslogServerManager.getStorageUsage
            Dim ra As ReportDataCollection = New ReportDataCollection()
            Dim t As ReportTime = New ReportTime()
            Dim ret As ReportData = New ReportData()
            Dim ds As DataSetData = New DataSetData()
            Dim reportIndex As Integer
            Try
                ra = OpenReportDataCollection()
                ' If this key is absent, Find gives -1, nothing is queried, and Nothing is
                ' returned.
                reportIndex = ra.Find("STORAGE_USAGE")
                If Not reportIndex = -1 Then
                    ret = ra(reportIndex)
                    t = SetPredefinedReportTime(TimeRange, Time)
                    ret.SQLToTime = t.TimeTo
                    ret.SQLFromTime = t.TimeFrom
                    ret.FromDateTime = t.TimeFromText
                    ret.ToDateTime = t.TimeToText
                    ret.SQLCountQuery = "NOCOUNT"
                    ret.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                    ret.SNMPInterface = MonitorID
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACEID>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLFROMTIME>", ret.SQLFromTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLTOTIME>", ret.SQLToTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLDEVICE>", ret.DeviceSelection)
                    ds = GetDataset(ret.SQLQuery, 0, 0, "", "", "")
                    ret.Data = ds
                    Return ret
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                ra = Nothing
                ret = Nothing
                t = Nothing
                ds = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the STORAGE_USAGE_TREND report, built the same way as the other storage reports
        ''' but from its own stored SQL.
        ''' </summary>
        Public Function getStorageUsageWithTrend(Device As String, MonitorID As Integer, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional Time As Date = Nothing) As ReportData Implements ISyslogServerManager.getStorageUsageWithTrend
            Dim ra As ReportDataCollection = New ReportDataCollection()
            Dim ret As ReportData = New ReportData()
            Dim t As ReportTime = New ReportTime()
            Dim ds As DataSetData = New DataSetData()
            Dim reportIndex As Integer
            Try
                ra = OpenReportDataCollection()
                ' Any trend calculation lives in the stored definition's SQL; this method only
                ' fills placeholders and runs it.
                reportIndex = ra.Find("STORAGE_USAGE_TREND")
                If Not reportIndex = -1 Then
                    ret = ra(reportIndex)
                    t = SetPredefinedReportTime(TimeRange, Time)
                    ret.SQLToTime = t.TimeTo
                    ret.SQLFromTime = t.TimeFrom
                    ret.FromDateTime = t.TimeFromText
                    ret.ToDateTime = t.TimeToText
                    ret.SQLCountQuery = "NOCOUNT"
                    ret.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                    ret.SNMPInterface = MonitorID
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACEID>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLFROMTIME>", ret.SQLFromTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLTOTIME>", ret.SQLToTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLDEVICE>", ret.DeviceSelection)
                    ds = GetDataset(ret.SQLQuery, 0, 0, "", "", "")
                    ret.Data = ds
                    Return ret
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                ra = Nothing
                ret = Nothing
                t = Nothing
                ds = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the DEVICE_USAGE report for one device. Unlike the other reports it takes no
        ''' reference time and no monitor or interface ID.
        ''' </summary>
        Public Function getCPUUsage(Device As String, Optional TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours) As ReportData Implements ISyslogServerManager.getCPUUsage
            Dim ra As ReportDataCollection = New ReportDataCollection()
            Dim ret As ReportData = New ReportData()
            Dim ds As DataSetData = New DataSetData()
            Dim t As ReportTime = New ReportTime()
            Try
                ra = OpenReportDataCollection()
                ' Item is the explicit form of the indexer used in the other methods. The -1 check
                ' again guards against a missing definition.
                Dim device_usage As Integer = ra.Find("DEVICE_USAGE")
                If Not device_usage = -1 Then
                    ret = ra.Item(device_usage)
                    ' Nothing is passed as the reference time, so the window is computed from the
                    ' default Date value, just as when callers of the other methods omit Time.
                    t = SetPredefinedReportTime(TimeRange, Nothing)
                    ret.SQLToTime = t.TimeTo
                    ret.SQLFromTime = t.TimeFrom
                    ret.FromDateTime = t.TimeFromText
                    ret.ToDateTime = t.TimeToText
                    ret.SQLCountQuery = "NOCOUNT"
                    ret.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                    ' SNMPInterface is never assigned in this method, so <SNMPINTERFACEID> is
                    ' filled with whatever value the stored definition already holds.
                    ret.SQLQuery = Replace(ret.SQLQuery, "<SNMPINTERFACEID>", ret.SNMPInterface)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLFROMTIME>", ret.SQLFromTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLTOTIME>", ret.SQLToTime)
                    ret.SQLQuery = Replace(ret.SQLQuery, "<VIEWSQLDEVICE>", ret.DeviceSelection)

                    ds = GetDataset(ret.SQLQuery, 0, 0, "", "", "")

                    ret.Data = ds
                    Return ret
                End If
            Catch ex As Exception
                Return Nothing
            Finally
                ra = Nothing
                ret = Nothing
                ds = Nothing
                t = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns an SNMP_Data result of an HTTP check against URL, with the optional credentials
        ''' passed through unchanged to whichever test runs.
        ''' </summary>
        Public Function getHTTPStatus(DeviceID As String, URL As String, Optional Username As String = "", Optional Password As String = "", Optional Domain As String = "") As SNMP_Data Implements ISyslogServerManager.getHTTPStatus
            Try
                Dim StoredDevice As DeviceSettings
                ' The device must be known: without stored settings no test is attempted and
                ' Nothing is returned.
                StoredDevice = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(StoredDevice) Then
                    ' AgentEnabled selects the path. Agent-enabled devices run the test through
                    ' AgentService with the device ID, and all others are tested directly from
                    ' this process.
                    If StoredDevice.AgentEnabled Then
                        Return AgentService.AgentServiceGetHTTPTest(DeviceID, URL, Username, Password, Domain)
                    Else
                        ' The direct path always uses WebProtocols.HTTP and passes the fixed value
                        ' 10000 to HTTPTest.
                        Return networkMonitors.HTTPTest(WebProtocols.HTTP, URL, 10000, Username, Password, Domain)
                    End If
                Else
                    ' An unknown device ID and an exception during the lookup or test both surface
                    ' to the caller as Nothing.
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class
