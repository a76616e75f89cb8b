''' <summary>
''' A running process in a VMware guest.
''' </summary>
<Serializable()> Public Class vmProcessInfo
    Public Name As String
    Public PID As Long
    Public Owner As String
    Public CmdLine As String
    Public StartTime As Date
End Class
