''' <summary>
''' The IP security actions the server checks statistics source and destination addresses
''' against; read from bleedingneosec.xml.
''' </summary>
<Serializable()> Public Class StatisticsActionCollection
    Inherits List(Of mStatisticsEventAction)
End Class
