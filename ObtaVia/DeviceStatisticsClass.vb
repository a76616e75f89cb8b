''' <summary>
''' Serializable statistics record: a running Long total, last-event date, and two Long arrays with
''' indices 0 through 13.
''' </summary>
<Serializable()> Public Class DeviceStatisticsClass
    Public mtotalSyslogCounts As Long

    Public mLastEvent As Date
    Public SyslogEventsBySeverity(13) As Long
    Public CollectedSyslogEventBySeverity(13) As Long

    Sub New()

    End Sub
End Class
