''' <summary>
''' Availability of a monitor over a time range.
''' </summary>
<Serializable()> Public Class AvailabilityByMonitor
    Public MonitorID As String
    Public MonType As MonitorType
    Public MonAgent As MonitorAgentType
    Public TimeRange As PredefinedReportTime
    Public AvailabilityPercent As Double
    Public TotalAvailability As Double
    Public AvailabilityFailed As Double
    Public AvailabilitySuccess As Double
End Class
