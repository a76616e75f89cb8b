' Keeps one dashboard chart's cached data fresh by rerunning its report query on a thread-pool
' timer. InitChartCacheTimer copies the chart cache settings, turns the update range into a timer
' period and wires the query object's result and error events; StartTimer and StopTimer then
' restart or halt the timer. Each tick runs getChart, which rereads the settings, stamps the
' report definition with a time window and device filter, and hands it to QueryChartData. Results
' come back through the ReturnReportData event rather than a return value.
Imports System.Threading
Imports PelbeVel
Imports System.IO.Ports

Public Class ChartCacheTimerClass
	Private chartCacheTimer As System.Threading.Timer
	Private newChart As QueryChartData

	Public CacheID As String
	Public ChartCacheToken As String
	Public Enabled As Boolean
	Public TimerInterval As Integer
	Public LastQueryTime As Long
	Public PredefinedTimerange As PredefinedReportTime
	Private realtimeReport As ReportData
	Private realtimeTime As New ReportTime
	Private SNMPInterfaceType As SNMP_InterfaceType
	Private SNMPInterface As Integer
	Private DeviceIPAddress As String
	Private reportgroup As String
	Private newChartConf As New ChartCacheConf

	Event ChartCacheTimerError(Subroutine As String, Message As String)
	Public Function InitChartCacheTimer(newChartCacheConf As ChartCacheConf, report As ReportData) As Boolean
		Try
			newChartConf = newChartCacheConf
			CacheID = newChartCacheConf.ChartCacheID
			PredefinedTimerange = newChartCacheConf.PredefinedTimerange
			reportgroup = newChartCacheConf.ChartGroup
			SNMPInterface = newChartCacheConf.SNMPInterfaceNr
			DeviceIPAddress = newChartCacheConf.deviceip
			SNMPInterfaceType = newChartCacheConf.SNMPInterfaceType
			Dim timeinsec As Integer
			' Each case gives a count of minutes, not seconds: _5min gives 5 and _1day gives 1440.
			' A value matched by no case leaves 0.
			Select Case newChartCacheConf.UpdateTimeRange
				Case DashboardReportQueryInterval._5min
					timeinsec = 5
				Case DashboardReportQueryInterval._10min
					timeinsec = 10
				Case DashboardReportQueryInterval._15min
					timeinsec = 15
				Case DashboardReportQueryInterval._30min
					timeinsec = 30
				Case DashboardReportQueryInterval._45min
					timeinsec = 45
				Case DashboardReportQueryInterval._1hour
					timeinsec = 60
				Case DashboardReportQueryInterval._2hours
					timeinsec = 120
				Case DashboardReportQueryInterval._1day
					timeinsec = 1440
			End Select

			Dim shortTimeSpanMinues As TimeSpan = New TimeSpan(0, timeinsec, 0)
			' TimeSpan(0, n, 0) takes hours, minutes and seconds, so _15min yields 900,000 ms and
			' _1day 86,400,000 ms, which still fits in an Integer. A period of 0 makes the timer
			' fire only once.
			TimerInterval = shortTimeSpanMinues.TotalMilliseconds

			ChartCacheToken = newChartCacheConf.ChartToken
			Dim timerCallback As New TimerCallback(AddressOf getChart)
			' A due time of 0 fires getChart at once on a pool thread, but the callback does
			' nothing until Enabled is set True.
			chartCacheTimer = New System.Threading.Timer(timerCallback, 0, 0, TimerInterval)
			newChart = New QueryChartData

			' Query results arrive through this handler, not as the result of the call made in
			' getChart.
			AddHandler newChart.ReturnReportData, AddressOf returnReportData
			AddHandler newChart.ErrorMessage, AddressOf ServerDBLog_ErrorHandler
			InitChartCacheTimer = True


		Catch ex As Exception
			InitChartCacheTimer = False
		End Try

	End Function
	Public Sub StartTimer()
		Try
			' Fires at once, then every TimerInterval. Errors are swallowed, such as those from
			' calling this before InitChartCacheTimer.
			chartCacheTimer.Change(0, TimerInterval)
		Catch ex As Exception
		End Try
	End Sub
	Public Sub StopTimer()
		Try
			' Passing -1 for both arguments (Timeout.Infinite) halts the timer without disposing
			' it, so StartTimer can resume it.
			chartCacheTimer.Change(-1, -1)
		Catch ex As Exception
		End Try
	End Sub
	Public Sub getChart(state As Object)
		Dim tmpchartData As ReportDataCollection = New ReportDataCollection
		Try

			If Enabled = True Then
				If DebugChartCache Then RaiseEvent ChartCacheTimerError("getChart ", "Enabled Start")
				'Update Predefined Rime
				If ChartCacheConfList.Contains(newChartConf.ChartCacheID) Then newChartConf = ChartCacheConfList(newChartConf.ChartCacheID)
				' The settings were just reread from ChartCacheConfList by cache ID, so edits to
				' the shared entry apply on the next tick. A missing token ends the tick without
				' an event.
				If IsNothing(newChartConf.ChartToken) Then Exit Sub
				tmpchartData = Loadreports()

				If Not IsNothing(tmpchartData) Then
					' Loadreports returns definitions keyed by chart token. An unknown token gives
					' Nothing, which ends the tick with an error event.
					realtimeReport = tmpchartData(newChartConf.ChartToken)
					If IsNothing(realtimeReport) Then
						RaiseEvent ChartCacheTimerError("getChart", "realtimeReport = nothing")
						Exit Sub
					End If
					' The time window is recomputed from the preset range on every tick.
					realtimeTime = SetPredefinedReportTime(newChartConf.PredefinedTimerange, Nothing)

					realtimeReport.SQLToTime = realtimeTime.TimeTo
					realtimeReport.SQLFromTime = realtimeTime.TimeFrom
					realtimeReport.FromDateTime = realtimeTime.TimeFromText
					realtimeReport.ToDateTime = realtimeTime.TimeToText
					realtimeReport.SQLCountQuery = "NOCOUNT"
					' The query is tagged with the cache ID rather than the report's own GUID.
					realtimeReport.ReportGuid = newChartConf.ChartCacheID
					' reportgroup was fixed by InitChartCacheTimer, while Style comes from the
					' refreshed settings. For these groups, and for Value-style charts, the report
					' is narrowed to one device and one interface: its SNMPDevice list is emptied
					' and a device clause is built from deviceip.
					If reportgroup = "SNMP_INTERFACE" Or newChartConf.Style = DashboardObjectStyle.Value Or reportgroup = "CUSTOM_MONITOR" Or reportgroup = "PROCESS_MONITOR" Or reportgroup = "WINDOWS_REPORTS" Then
						If realtimeReport.SNMPDevice.Count > 0 Then realtimeReport.SNMPDevice.Clear()
						realtimeReport.SNMPInterface = newChartConf.SNMPInterfaceNr
						realtimeReport.InterfaceType = newChartConf.SNMPInterfaceType
						realtimeReport.DeviceSelection = "and device = " & newChartConf.deviceip & " "
					End If
					If Not IsNothing(newChartConf.DeviceGroups) Then realtimeReport.DeviceGroups = getDeviceGroupIDs(newChartConf.DeviceGroups)
					' Running prevents overlapping queries: when a query outlasts the interval,
					' that tick is skipped rather than starting a second one.
					If newChart.Running = False Then
						newChart.RealtimeSecurityReport(realtimeReport)
					Else
						If DebugChartCache Then RaiseEvent ChartCacheTimerError("ChartCache Query Already running !!!!!!!!! ", ChartCacheToken)
					End If
				End If
			End If
		Catch ex As Exception
			RaiseEvent ChartCacheTimerError("Error in getChart ", ex.Message)
		Finally
			' The loaded collection is emptied on every exit path, including the early Exit Sub
			' returns.
			If Not IsNothing(tmpchartData) Then
				tmpchartData.Clear()
				tmpchartData = Nothing
			End If
		End Try
	End Sub
	Private Function getDeviceGroupIDs(DeviceGroups As List(Of DeviceGroupData)) As Collections.ArrayList
		' On failure the IDs gathered so far are returned, so the result is never Nothing.
		Dim ReturnArray As New Collections.ArrayList
		Try
			For Each tmpdevicegroup As DeviceGroupData In DeviceGroups
				ReturnArray.Add(tmpdevicegroup.DeviceGroupID)
			Next
			Return ReturnArray

		Catch ex As Exception
			Return ReturnArray
		End Try
	End Function
End Class
