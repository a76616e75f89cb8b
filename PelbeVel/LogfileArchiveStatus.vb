''' <summary>
''' A log file of a device and the state of its archiving.
''' </summary>
<Serializable()> Public Class LogfileArchiveStatus
    Public ID As String
    Public Filename As String
    Public MD5Checksum As String
    Public TimeCreated As DateTime
    Public TimeArchiveStart As DateTime
    Public TimeArchiveStop As DateTime
    Public ArchiveStatus As Integer
End Class
