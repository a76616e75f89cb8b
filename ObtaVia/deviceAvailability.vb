' Holds a System.Timers.Timer for one device whose ticks call getChart, which refreshes a realtime
' report window only while Enabled is True. InitChartCacheTimer must run before StartTimer for the
' ticks to do anything. The Start and Stop wrappers swallow any error.
Imports System.Timers
Public Class deviceAvailability
    Public deviceID As String
    Public Enabled As Boolean
    Private chartCacheTimer As New Timer
    Private newChart As New QueryChartData
    Private realtimeTime As New PelbeVel.ReportTime

    Public Function InitChartCacheTimer(ByVal ReportToken As String, ByVal Interval As Integer) As Boolean
        Try
            deviceID = ReportToken
            chartCacheTimer.Interval = Interval
            ' Each call adds another handler, so calling this twice makes getChart run twice per
            ' tick.
            AddHandler chartCacheTimer.Elapsed, AddressOf getChart
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub StartTimer()
        Try
            chartCacheTimer.Start()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub StopTimer()
        Try
            chartCacheTimer.Stop()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub getChart(sender As Object, e As ElapsedEventArgs)
        Try

            If Enabled Then
                realtimeTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(PelbeVel.PredefinedReportTime.Realtime_Hour, Date.MinValue)
            End If

        Catch ex As Exception

        End Try

    End Sub
End Class
