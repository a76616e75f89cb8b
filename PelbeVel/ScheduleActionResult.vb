''' <summary>
''' Result of a schedule action sent to the server.
''' </summary>
<Serializable()> Public Class ScheduleActionResult
    Public Status As Boolean
    Public StatusText As String
End Class
