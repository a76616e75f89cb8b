''' <summary>
''' A running process of a device.
''' </summary>
<Serializable()> Public Class ProcessInfo
    Public ProcessID As Integer
    Public ProcessName As String
End Class
