''' <summary>
''' Today's totals of the syslog server.
''' </summary>
<Serializable()> Public Class ServerStatsData
    Public ServerName As String
    Public TotalEventsToday As Long
    Public TotalBytesToday As Long
End Class
