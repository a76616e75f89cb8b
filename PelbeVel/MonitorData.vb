''' <summary>
''' The latest stored reading of a monitor (snmpdata).
''' </summary>
<Serializable()> Public Class MonitorData
    Public ID As Long
    Public avgval As Double
    Public minval As Double
    Public maxval As Double
    Public strVal As String
    Public Loss As Integer
    Public response As Integer
    ''' <summary>
    ''' UTC time in seconds of the reading.
    ''' </summary>
    Public LastCheck As Long
End Class
