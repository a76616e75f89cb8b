''' <summary>
''' One named value of a monitor's last poll, e.g. the key TOTALCPUUSAGE.
''' </summary>
<Serializable()> Public Class DataBucket
    Public Key As String
    Public Description As String
    Public Legend As String
    Public MonType As MonitorType
    Public DataType As MonitorDataType
    Public Val As Double
    Public TextVal As String
    ''' <summary>
    ''' UTC time in seconds of the value.
    ''' </summary>
    Public DateTimeUTC As Long
End Class
