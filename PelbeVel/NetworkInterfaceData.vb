''' <summary>
''' Traffic of a network interface in bits per second.
''' </summary>
<Serializable()> Public Class NetworkInterfaceData
    Public inbps As Double
    Public outbps As Double
    ''' <summary>
    ''' UTC time in seconds of the reading.
    ''' </summary>
    Public LastCheck As Long
End Class
