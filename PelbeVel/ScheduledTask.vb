''' <summary>
''' One scheduled task on a device, with last and next run times, last result code and missed run
''' count.
''' </summary>
<Serializable()> Public Class ScheduledTask
    Public DeviceID As String
    Public TaskName As String
    Public TaskPath As String
    Public LastRunTime As Date
    Public NextRunTime As Date
    Public LastTaskResult As Long
    Public NumberOfMissedRuns As Long
End Class
