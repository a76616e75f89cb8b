''' <summary>
''' CPU load of a device in percent.
''' </summary>
<Serializable()> Public Class CPUData
    Public avgval As Double
    ''' <summary>
    ''' UTC time in seconds of the reading.
    ''' </summary>
    Public LastCheck As Long
End Class
