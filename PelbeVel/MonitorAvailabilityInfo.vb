''' <summary>
''' A monitor and its device, with the monitor's current status.
''' </summary>
<Serializable()> Public Class MonitorAvailabilityInfo
    Public Hostname As String
    Public Device As String
    Public DeviceID As String
    Public MonitorID As Integer
    Public Description As String
    Public MonType As MonitorType
    Public Status As MonitorStatus
    Public StatusText As String
    Public LastValue As String
End Class
