''' <summary>
''' The loaded devices, keyed by host name.
''' </summary>
<Serializable()> Public Class SyslogDevices
    Public devices As Hashtable
End Class
