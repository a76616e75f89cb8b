''' <summary>
''' One IPv4 route of a device, with destination, netmask and gateway stored as Long numbers, plus
''' metric and interface index.
''' </summary>
<Serializable()> Public Class Asset_NET_RouteIPv4
    Public deviceID As String
    Public Name As String
    Public Destination As Long
    Public Netmask As Long
    Public Gateway As Long
    Public Metric As Integer
    Public IfIndex As Integer

End Class
