''' <summary>
''' One device type, for example STDSYSLOG with the description Standard syslog.
''' </summary>
<Serializable()> Public Class mDeviceTypes
    Public DeviceTypeID As Integer
    Public DeviceType As String
    Public Description As String
End Class
