''' <summary>
''' One monitor of a monitor list.
''' </summary>
<Serializable()> Public Class MonitorListItem
    Public MonitorID As Long
    Public MonitorType As MonitorType
    Public Device As Long
    Public MonitorDescription As String
End Class
