Imports System.Timers

''' <summary>
''' Samples one performance counter every TimerInterval milliseconds and raises the value,
''' and an alert when it is above PerformanceThreshold.
''' </summary>
Public Class PerformanceClass
    Public Event PerfMonEvent(ByVal Category As String, ByVal Counter As String, ByVal PerfData As String)
    Public Event PerfMonData(ByVal PerfData As Object)
    Public Event PerfMonAlert(ByVal Category As String, ByVal Counter As String, ByVal PerfData As String, ByVal Threshold As Object, Severity As AgentSeverity)

    Public Category As String
    Public Instance As String
    Public Counter As String
    Public PerformanceThreshold As Double
    Public PerformanceSeverity As AgentSeverity
    Public TimerInterval As Double = 60000
    Public PerformanceCounterName As String

    Private PerfCounter As PerformanceCounter
    Private WithEvents PerfTimer As Timer

    Public Sub StartPerf()
        PerfCounter = New PerformanceCounter(Category, Counter, Instance, True)
        ' The first sample of a rate counter is always 0; it starts the measurement.
        PerfCounter.NextValue()
        PerfTimer = New Timer(TimerInterval)
        PerfTimer.Enabled = True
    End Sub

    Private Sub PerfTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles PerfTimer.Elapsed
        Try
            Dim PerfValue As Single = PerfCounter.NextValue()
            RaiseEvent PerfMonEvent(Category, Counter, PerfValue.ToString)
            RaiseEvent PerfMonData(PerfValue)
            If PerfValue > PerformanceThreshold Then
                RaiseEvent PerfMonAlert(Category, Counter, PerfValue.ToString, PerformanceThreshold, PerformanceSeverity)
            End If
        Catch ex As Exception
            RaiseEvent PerfMonEvent(Category, Counter, ex.Message)
        End Try
    End Sub
End Class
