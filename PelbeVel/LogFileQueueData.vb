''' <summary>
''' One line for a device's log file, queued for the log file writer.
''' </summary>
<Serializable()> Public Class LogFileQueueData
    Public Device As String
    Public EventData As String
    Public LogDate As String
    Public LogSeverityText As String
    Public LogFilePath As String
    Public LogfileName As String
    ''' <summary>
    ''' Nothing writes the full line (date, device, event data).
    ''' </summary>
    Public FileType As Nullable(Of LogFileType)
    Public PutToArchive As Boolean
    Public ArchiveFolder As String
End Class
