''' <summary>
''' One Windows event log entry as read from a device over WMI.
''' </summary>
<Serializable()> Public Class EventMessage
    Public DeviceType As String
    Public LogSource As String
    Public TimeCollected As DateTime
    Public Source As String
    Public Category As String
    Public EventCode As Integer
    Public EventUser As String
    Public Severity As Integer
    Public Eventdata As String
End Class
