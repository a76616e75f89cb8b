Imports System.Management.Automation
Imports System.Data.SqlClient
Imports PelbeVel
Imports System.Security.Permissions
Imports System.ServiceModel
Imports System.Threading
Imports System.Net
Imports System.Web
Imports System.Net.Mail
Imports edtFTPnet
Imports System.Reflection
Imports nsWMI
Imports NsSnmpInfo
Imports FGSchedule
Imports FGReport
Imports Newtonsoft
Imports FGServerCommGeneral
Imports LiteDB

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

    ''' <summary>
    ''' Performs a traceroute using the ping module
    ''' </summary>
    ''' <param name="Host">Host</param>
    ''' <param name="Timeout">Timeout in ms</param>
    ''' <param name="Ttl">Time to live</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Traceroute(ByVal Host As String, ByVal Timeout As Integer, ByVal Ttl As Integer) As String Implements ISyslogServerManager.Traceroute
        ' Any failure in the ping module is swallowed and comes back as Nothing, so callers must
        ' treat Nothing as "no result" rather than an empty trace.
        Try
            Return PingModule.Traceroute(Host, Timeout, Ttl)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Makes an IMCP echo call with specified TTL and Timeout
    ''' </summary>
    ''' <param name="Host">Host name</param>
    ''' <param name="Timeout">Timeout value in MS</param>
    ''' <param name="Ttl">Time to live</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function Ping(ByVal Host As String, ByVal Timeout As Integer, ByVal Ttl As Integer) As String Implements ISyslogServerManager.Ping
        ' Any failure is returned as Nothing, the same as for Traceroute, so callers cannot tell
        ' an unreachable host from an internal error.
        Try
            Return PingModule.Ping(Host, Timeout, Ttl)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes a devices ID and performs a ping on either the server or the Network Agent if defined.
    ''' </summary>
    ''' <param name="DeviceID">ID of the device</param>
    ''' <param name="Timeout">Timeout for ping</param>
    ''' <param name="Ttl">Time to live</param>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Function PingByDeviceID(ByVal DeviceID As String, ByVal Timeout As Integer, ByVal Ttl As Integer) As String Implements ISyslogServerManager.PingByDeviceID
        Try
            Dim DevSettings As DeviceSettings

            ' An empty DeviceID, or one with no settings, falls out of every branch. The function
            ' then returns Nothing, the same value an exception gives.
            If Not String.IsNullOrEmpty(DeviceID) Then

                DevSettings = getDeviceSettingsByDeviceID(DeviceID)

                If Not IsNothing(DevSettings) Then
                    ' A network agent takes precedence over the device agent. AgentEnabled is only
                    ' checked when NetworkAgentID is empty, so reordering these checks changes
                    ' which host sends the echo.
                    If Not String.IsNullOrEmpty(DevSettings.NetworkAgentID) Then

                        ' The network agent path uses Timeout but not Ttl. The reply status is
                        ' turned into text here, whereas the direct Ping below already returns
                        ' text.
                        Return PelbeVel.networkfunctions.PingReplyStatusToText(NetworkAgentService.NetworkAgent_Ping(DevSettings.NetworkAgentID, DevSettings.IPAddress, Timeout))

                    Else
                        If DevSettings.AgentEnabled Then

                            ' The agent service is given neither Timeout nor Ttl, so the caller's
                            ' values have no effect on this path.
                            Return PelbeVel.networkfunctions.PingReplyStatusToText(AgentService.AgentServicePing(DeviceID, DevSettings.IPAddress))

                        Else
                            ' Only when no agent of either kind applies does this server ping the
                            ' device itself, with the caller's Timeout and Ttl.
                            Return Ping(DevSettings.IPAddress, Timeout, Ttl)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns availability for device based on duration.
    ''' </summary>
    ''' <param name="Device">Name of the device</param>
    ''' <param name="TimeRange">Time range enumeration</param>
    ''' <param name="Time">Time to calculate from</param>
    ''' <returns>ReportData</returns>
    ''' <remarks></remarks>
    Public Function getDeviceAvailability(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional ByVal Time As DateTime = #12:00:00 AM#) As ReportData Implements ISyslogServerManager.getDeviceAvailability

        Dim Reports As New ReportDataCollection
        Try
            Reports = OpenReportDataCollection()

            ' Find returns -1 when the report template is absent. The function then skips the
            ' query and returns Nothing.
            Dim RepInd As Integer = Reports.Find("DEVICE_AVAILABILITY")
            If Not RepInd = -1 Then
                Dim MyReport As New ReportData
                MyReport = Reports.Item(RepInd)

                Dim ReportTime As New ReportTime
                ' The range is worked out before the placeholders are replaced, because the
                ' replacements read SQLFromTime and SQLToTime.
                ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, Time)
                MyReport.SQLToTime = ReportTime.TimeTo
                MyReport.SQLFromTime = ReportTime.TimeFrom
                MyReport.FromDateTime = ReportTime.TimeFromText
                MyReport.ToDateTime = ReportTime.TimeToText
                MyReport.SQLCountQuery = "NOCOUNT"

                ' DeviceSelection begins with " and ", so the template's <VIEWSQLDEVICE> must sit
                ' where an extra condition can be appended to a WHERE clause. The device column is
                ' compared with INET_ATON(Device), not with the name string.
                MyReport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                ' Replace changes every occurrence of a placeholder and leaves the query unchanged
                ' where a placeholder is missing.
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLFROMTIME>", MyReport.SQLFromTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLTOTIME>", MyReport.SQLToTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLDEVICE>", MyReport.DeviceSelection)

                Dim data As New DataSetData
                data = GetDataset(MyReport.SQLQuery, 0, 0, "", "", "")

                MyReport.Data = data
                Return (MyReport)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' Clearing Reports here does not affect the report already handed back by the Return.
            Reports = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns device availability for time frame
    ''' </summary>
    ''' <param name="Device">Name of the device</param>
    ''' <param name="TimeRange">Time range predefined</param>
    ''' <param name="Time">Time to run from if other then this day</param>
    ''' <returns>DataSet</returns>
    ''' <remarks></remarks>
    Public Function getDeviceAvailabilityByHour(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional ByVal Time As DateTime = #12:00:00 AM#) As System.Data.DataSet Implements ISyslogServerManager.getDeviceAvailabilityByHour
        Try

            ' TimeFrom and TimeTo are concatenated straight into the SQL and compared with
            ' timecollected. The query treats that column as seconds since 1 January 1970.
            Dim ReportTime As ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, Time)

            ' Each sample is floored to its hour by rebuilding day, month name, year and hour as
            ' text and converting that back to a datetime. For example, timecollected 90000 gives
            ' "2 January 1970 1:00:00". The GROUP BY repeats the same expression, so each hour
            ' yields one averaged row. BETWEEN includes both ends of the range.
            Dim sqlquery As String = "select convert(datetime,datename(DAY,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(MONTH,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(YEAR,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(HOUR,DATEADD([second], timecollected, '1/1/1970')) + ':00:00') as 'Time of day', avg(availability) as 'Availability' from Availability where timecollected between " & ReportTime.TimeFrom & " And " & ReportTime.TimeTo & " And device = " & INET_ATON(Device) & " group by convert(datetime,datename(DAY,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(MONTH,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(YEAR,DATEADD([second], timecollected, '1/1/1970')) + ' ' + datename(HOUR,DATEADD([second], timecollected, '1/1/1970')) + ':00:00') order by 'Time of day' asc"

            Dim data As New DataSetData
            data = GetDataset(sqlquery, 0, 0, "", "", "")
            ' Nothing is returned both when the dataset holds no data and when the query throws.
            If Not IsNothing(data.Data) Then
                Return data.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Get availability from a device grouped by the minute interval given.
    ''' </summary>
    ''' <param name="Device">Name of the device</param>
    ''' <param name="TimeRange">The time range</param>
    ''' <param name="Time">If custom this is the time compared to</param>
    ''' <param name="MinuteInterval">Interval in minutes to group by</param>
    ''' <returns>DataSet</returns>
    ''' <remarks></remarks>
    Public Function getDeviceAvailabilityByMinuteInterval(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional ByVal Time As DateTime = #12:00:00 AM#, Optional ByVal MinuteInterval As Integer = 2) As System.Data.DataSet Implements ISyslogServerManager.getDeviceAvailabilityByMinuteInterval

        Try

            Dim ReportTime As ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, Time)

            ' Integer division followed by multiplication floors each timestamp to a multiple of
            ' MinuteInterval minutes, counted from SQL Server date 0 (1 January 1900). With an
            ' interval of 5, a sample at 10:07:30 lands in the 10:05 bucket. Buckets line up with
            ' midnight only when the interval divides 1440. Because rows are also grouped by
            ' Maintenance, one bucket can produce two rows when the flag changes inside it. A
            ' MinuteInterval of 0 makes the division fail, and the caller then gets Nothing.
            Dim sqlquery As String = "select dateadd([minute], datediff([minute],0,DATEADD([second], timecollected, '1/1/1970')) / " & MinuteInterval & " * " & MinuteInterval & ", 0) as 'Time of day', avg(availability) as 'Availability', Maintenance as 'Maintenance' from Availability where timecollected between " & ReportTime.TimeFrom & " And " & ReportTime.TimeTo & " And device = " & INET_ATON(Device) & " group by dateadd([minute], datediff([minute],0,DATEADD([second], timecollected, '1/1/1970')) / " & MinuteInterval & " * " & MinuteInterval & ", 0), Maintenance order by 'Time of day' asc"

            Dim data As New DataSetData
            data = GetDataset(sqlquery, 0, 0, "", "", "")
            If Not IsNothing(data.Data) Then
                Return data.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Get availability from a device grouped by the minute interval given.
    ''' </summary>
    ''' <param name="Device">Name of the device</param>
    ''' <param name="StartTime">The start time to get availability from</param>
    ''' <param name="EndTime">The end time to get availability from</param>
    ''' <param name="MinuteInterval">Interval in minutes to group by</param>
    ''' <returns>DataSet</returns>
    ''' <remarks></remarks>
    Public Function getDeviceAvailabilityByMinuteIntervalDateRange(ByVal Device As String, ByVal StartTime As DateTime, ByVal EndTime As DateTime, Optional ByVal MinuteInterval As Integer = 2) As System.Data.DataSet Implements ISyslogServerManager.getDeviceAvailabilityByMinuteIntervalDateRange

        Try

            ' StartTime and EndTime are converted before use because they are compared with
            ' timecollected, the same epoch-second column as above. The converted values are
            ' inserted into the SQL as text.
            Dim FromDateTimeUtc = datimeFunctions.DateTimeToUtc(StartTime)
            Dim ToDateTimeUtc = datimeFunctions.DateTimeToUtc(EndTime)

            ' This uses the same bucketing as getDeviceAvailabilityByMinuteInterval, with an
            ' explicit range instead of a predefined one, so the same divide-by-zero and
            ' Maintenance split apply.
            Dim sqlquery As String = "select dateadd([minute], datediff([minute],0,DATEADD([second], timecollected, '1/1/1970')) / " & MinuteInterval & " * " & MinuteInterval & ", 0) as 'Time of day', avg(availability) as 'Availability', Maintenance as 'Maintenance' from Availability where timecollected between " & FromDateTimeUtc & " And " & ToDateTimeUtc & " And device = " & INET_ATON(Device) & " group by dateadd([minute], datediff([minute],0,DATEADD([second], timecollected, '1/1/1970')) / " & MinuteInterval & " * " & MinuteInterval & ", 0), Maintenance order by 'Time of day' asc"

            Dim data As New DataSetData
            data = GetDataset(sqlquery, 0, 0, "", "", "")
            If Not IsNothing(data.Data) Then
                Return data.Data
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns device availability by percent. This is not % as 100% 
    ''' but % of seconds available where 60 seconds is 100% 
    ''' </summary>
    ''' <param name="Device">Name of the device</param>
    ''' <param name="TimeRange">Time range ie this week</param>
    ''' <returns>AvailabilityByDevice</returns>
    ''' <remarks></remarks>
    Public Function getDeviceAvailabilityByPercent(ByVal Device As String, ByVal TimeRange As PredefinedReportTime) As AvailabilityByDevice Implements ISyslogServerManager.getDeviceAvailabilityByPercent
        Try
            ' This method and getDeviceAvailabilityStatus make the identical call, so both return
            ' the same result for the same arguments.
            Return ServerDBlog.getAvailabilityByDevice(Device, TimeRange)


        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Gets the availability status by device name and timerange
    ''' </summary>
    ''' <param name="Device">Name of the device</param>
    ''' <param name="TimeRange">Time range to get by</param>
    ''' <returns>AvailabilityByDevice</returns>
    ''' <remarks></remarks>
    Public Function getDeviceAvailabilityStatus(ByVal Device As String, ByVal TimeRange As PredefinedReportTime) As AvailabilityByDevice Implements ISyslogServerManager.getDeviceAvailabilityStatus
        Try
            Return ServerDBlog.getAvailabilityByDevice(Device, TimeRange)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Gets current availability by monitor ID and time range
    ''' </summary>
    ''' <param name="MonitorID">ID of the availabilitymonitor</param>
    ''' <param name="TimeRange">Time range to get</param>
    ''' <returns>AvailabilityByMonitor</returns>
    ''' <remarks></remarks>
    Public Function getMonitorAvailabilityStatus(ByVal MonitorID As Integer, ByVal TimeRange As PredefinedReportTime) As AvailabilityByMonitor Implements ISyslogServerManager.getMonitorAvailabilityStatus
        Try
            Return ServerDBlog.getAvailabilityByMonitor(MonitorID, TimeRange)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns the status of all services on the specific device. The highest severity found will be returned. 
    ''' If severity specifed is higher then all services will be counted. If target severity is warning and we 
    ''' have warning and error, a 2 is returned. If severity found is 2 and we are looking for >=1 a 2 will be returned.
    ''' For example if severity is 0 and target_severity is 0 and normal is 1+2 then a value of 0 is returned. 
    ''' </summary>
    ''' <param name="Device">Name of the device to scan</param>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    Public Function getServiceStatusByDevice(ByVal Device As String, ByVal StatusSeverity As Integer) As Integer Implements ISyslogServerManager.getServiceStatusByDevice
        Try
            ' The return type is Integer, so a failure is passed on to the caller rather than
            ' returned as a value that could not be told apart from a status of 0.
            Return ServerDBlog.getServicesStatusByDevice(Device, StatusSeverity)

        Catch ex As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Gets CPU usage of the device
    ''' </summary>
    ''' <param name="Device">Device name</param>
    ''' <param name="TimeRange">TimeRange Enum</param>
    ''' <param name="Time">Time to set from</param>
    ''' <returns>ReportData</returns>
    ''' <remarks></remarks>
    Public Function getDeviceCpuUsage(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional ByVal Time As DateTime = #12:00:00 AM#) As ReportData Implements ISyslogServerManager.getDeviceCpuUsage
        ' These locals are cleared in Finally. The report the caller receives is still intact,
        ' because the return value is captured before Finally runs.
        Dim Reports As New ReportDataCollection
        Dim ReportTime As New ReportTime
        Dim data As New DataSetData

        Dim MyReport As New ReportData
        Try
            Reports = OpenReportDataCollection()
            Dim RepInd As Integer = Reports.Find("SNMP_CPU_STATISTICS")
            If Not RepInd = -1 Then
                MyReport = Reports.Item(RepInd)

                ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, Time)
                MyReport.SQLToTime = ReportTime.TimeTo
                MyReport.SQLFromTime = ReportTime.TimeFrom
                MyReport.FromDateTime = ReportTime.TimeFromText
                MyReport.ToDateTime = ReportTime.TimeToText
                MyReport.SQLCountQuery = "NOCOUNT"

                MyReport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLFROMTIME>", MyReport.SQLFromTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLTOTIME>", MyReport.SQLToTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLDEVICE>", MyReport.DeviceSelection)

                data = GetDataset(MyReport.SQLQuery, 0, 0, "", "", "")
                MyReport.Data = data

                Return (MyReport)
            End If


        Catch ex As Exception
            ' Only this report method logs its failure. The other report methods return Nothing
            ' silently.
            ServerDBlog.SendErrorMessage("getDeviceCpuUsage", "Device " & Device & " " & ex.Message.ToString)
            Return Nothing
        Finally
            Reports = Nothing
            ReportTime = Nothing
            data = Nothing
            MyReport = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns device memory usage data
    ''' </summary>
    ''' <param name="Device">Name of the device</param>
    ''' <param name="TimeRange">Time frame</param>
    ''' <param name="Time">Time to start from</param>
    ''' <returns>Data as ReportData</returns>
    ''' <remarks></remarks>
    Public Function getDeviceMemoryUsage(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional ByVal Time As DateTime = #12:00:00 AM#) As ReportData Implements ISyslogServerManager.getDeviceMemoryUsage
        Dim Reports As New ReportDataCollection
        Dim MyReport As New ReportData
        Dim ReportTime As New ReportTime
        Dim data As New DataSetData

        Try
            Reports = OpenReportDataCollection()

            Dim RepInd As Integer
            ' The last-24-hours range uses a separate day-trend template, and every other range
            ' uses the statistics template. If either template is missing, the ranges that use it
            ' return Nothing.
            If TimeRange = PredefinedReportTime.Last24Hours Then
                RepInd = Reports.Find("MEMORY_MONITOR_DAY_TREND")
            Else
                RepInd = Reports.Find("SNMP_MEMORY_STATISTICS")
            End If

            If Not RepInd = -1 Then
                MyReport = Reports.Item(RepInd)

                ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, Time)
                MyReport.SQLToTime = ReportTime.TimeTo
                MyReport.SQLFromTime = ReportTime.TimeFrom
                MyReport.FromDateTime = ReportTime.TimeFromText
                MyReport.ToDateTime = ReportTime.TimeToText
                MyReport.SQLCountQuery = "NOCOUNT"

                MyReport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLFROMTIME>", MyReport.SQLFromTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLTOTIME>", MyReport.SQLToTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLDEVICE>", MyReport.DeviceSelection)

                data = GetDataset(MyReport.SQLQuery, 0, 0, "", "", "")
                MyReport.Data = data

                Return (MyReport)
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Reports = Nothing
            MyReport = Nothing
            ReportTime = Nothing
            data = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns device virtual memory usage data
    ''' </summary>
    ''' <param name="Device">Name of the device</param>
    ''' <param name="TimeRange">Time frame</param>
    ''' <param name="Time">Time to start from</param>
    ''' <returns>Data as ReportData</returns>
    ''' <remarks></remarks>
    Public Function getDeviceVirtualMemoryUsage(ByVal Device As String, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional ByVal Time As DateTime = #12:00:00 AM#) As ReportData Implements ISyslogServerManager.getDeviceVirtualMemoryUsage
        Dim Reports As New ReportDataCollection
        Dim MyReport As New ReportData
        Dim ReportTime As New ReportTime
        Dim data As New DataSetData

        Try
            Reports = OpenReportDataCollection()

            Dim RepInd As Integer
            ' This follows the same split as physical memory: a day-trend template for
            ' Last24Hours, and the statistics template otherwise.
            If TimeRange = PredefinedReportTime.Last24Hours Then
                RepInd = Reports.Find("VIRTUALMEMORY_MONITOR_DAY_TREND")
            Else
                RepInd = Reports.Find("SNMP_VIRTUALMEMORY_STATISTICS")
            End If

            If Not RepInd = -1 Then
                MyReport = Reports.Item(RepInd)

                ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, Time)
                MyReport.SQLToTime = ReportTime.TimeTo
                MyReport.SQLFromTime = ReportTime.TimeFrom
                MyReport.FromDateTime = ReportTime.TimeFromText
                MyReport.ToDateTime = ReportTime.TimeToText
                MyReport.SQLCountQuery = "NOCOUNT"

                MyReport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLFROMTIME>", MyReport.SQLFromTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLTOTIME>", MyReport.SQLToTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLDEVICE>", MyReport.DeviceSelection)

                data = GetDataset(MyReport.SQLQuery, 0, 0, "", "", "")
                MyReport.Data = data

                Return (MyReport)
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Reports = Nothing
            MyReport = Nothing
            ReportTime = Nothing
            data = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Gets availability of specific process
    ''' </summary>
    ''' <param name="Device">Device name</param>
    ''' <param name="MonitorID">ID of the monitor</param>
    ''' <param name="TimeRange">TimeRange Enum</param>
    ''' <param name="Time">Time to set from</param>
    ''' <returns>ReportData</returns>
    ''' <remarks></remarks>
    Public Function getProcessAvailability(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional ByVal Time As DateTime = #12:00:00 AM#) As ReportData Implements ISyslogServerManager.getProcessAvailability
        Dim Reports As New ReportDataCollection
        Dim MyReport As New ReportData
        Dim ReportTime As New ReportTime
        Dim data As New DataSetData

        Try
            Reports = OpenReportDataCollection()
            Dim RepInd As Integer = Reports.Find("PROCESS_AVAILABILITY")
            If Not RepInd = -1 Then
                MyReport = Reports.Item(RepInd)

                ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, Time)
                MyReport.SQLToTime = ReportTime.TimeTo
                MyReport.SQLFromTime = ReportTime.TimeFrom
                MyReport.FromDateTime = ReportTime.TimeFromText
                MyReport.ToDateTime = ReportTime.TimeToText
                MyReport.SQLCountQuery = "NOCOUNT"

                MyReport.DeviceSelection = " and device = " & INET_ATON(Device) & " "
                ' The monitor ID travels in SNMPInterface and fills the template's
                ' <SNMPINTERFACEID> placeholder, so the value substituted there is a monitor ID,
                ' not an interface number.
                MyReport.SNMPInterface = MonitorID

                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<SNMPINTERFACEID>", CStr(MyReport.SNMPInterface))
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLFROMTIME>", MyReport.SQLFromTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLTOTIME>", MyReport.SQLToTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLDEVICE>", MyReport.DeviceSelection)

                data = GetDataset(MyReport.SQLQuery, 0, 0, "", "", "")
                MyReport.Data = data

                Return (MyReport)
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Reports = Nothing
            MyReport = Nothing
            ReportTime = Nothing
            data = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Gets Mem usage of specific for process
    ''' </summary>
    ''' <param name="Device">Device name</param>
    ''' <param name="MonitorID">ID of the monitor</param>
    ''' <param name="TimeRange">TimeRange Enum</param>
    ''' <param name="Time">Time to set from</param>
    ''' <returns>ReportData</returns>
    ''' <remarks></remarks>
    Public Function getProcessMemUsage(ByVal Device As String, ByVal MonitorID As Integer, Optional ByVal TimeRange As PredefinedReportTime = PredefinedReportTime.Last24Hours, Optional ByVal Time As DateTime = #12:00:00 AM#) As ReportData Implements ISyslogServerManager.getProcessMemUsage
        Dim Reports As New ReportDataCollection
        Dim MyReport As New ReportData
        Dim ReportTime As New ReportTime
        Dim data As New DataSetData

        Try
            Reports = OpenReportDataCollection()
            Dim RepInd As Integer = Reports.Find("PROCESS_MEMUSAGE")
            If Not RepInd = -1 Then
                MyReport = Reports.Item(RepInd)

                ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, Time)
                MyReport.SQLToTime = ReportTime.TimeTo
                MyReport.SQLFromTime = ReportTime.TimeFrom
                MyReport.FromDateTime = ReportTime.TimeFromText
                MyReport.ToDateTime = ReportTime.TimeToText
                MyReport.SQLCountQuery = "NOCOUNT"

                MyReport.DeviceSelection = " and device = " & INET_ATON(Device) & " "

                ' As in getProcessAvailability, SNMPInterface carries the monitor ID into the
                ' <SNMPINTERFACEID> placeholder.
                MyReport.SNMPInterface = MonitorID

                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<SNMPINTERFACEID>", CStr(MyReport.SNMPInterface))

                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLFROMTIME>", MyReport.SQLFromTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLTOTIME>", MyReport.SQLToTime)
                MyReport.SQLQuery = Replace(MyReport.SQLQuery, "<VIEWSQLDEVICE>", MyReport.DeviceSelection)

                data = GetDataset(MyReport.SQLQuery, 0, 0, "", "", "")
                MyReport.Data = data

                Return (MyReport)
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Reports = Nothing
            MyReport = Nothing
            ReportTime = Nothing
            data = Nothing
        End Try

    End Function


End Class
