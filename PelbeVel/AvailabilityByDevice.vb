''' <summary>
''' Availability of a device over a time range.
''' </summary>
<Serializable()> Public Class AvailabilityByDevice
    Public Device As String
    Public TimeRange As PredefinedReportTime
    Public AvailabilityPercent As Double
    Public TotalAvailability As Double
    Public AvailabilityFailed As Double
    Public AvailabilitySuccess As Double
End Class
