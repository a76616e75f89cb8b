''' <summary>
''' The monitors of a device as handed to its Windows agent.
''' </summary>
<Serializable()> Public Class SnmpMonitorList
    Inherits List(Of SNMPMonitorConfiguration)
End Class
