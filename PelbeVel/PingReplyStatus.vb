''' <summary>
''' Result of one ping: round-trip time, TTL, success flag, IP and MAC addresses, reply buffer and a
''' status message.
''' </summary>
<Serializable()> Public Class PingReplyStatus
    Public RTT As Long
    Public TTL As Integer
    Public Status As Boolean
    Public IPAddress As String
    Public MacAddress As String
    Public Buffer() As Byte
    Public StatusText As String
End Class
