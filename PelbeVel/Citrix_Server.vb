<Serializable()> Public Class Citrix_Server
    Public Index As String
    Public ServerName As String
    Public IPAddress As String
    ''' <summary>
    ''' state Possible values: Available, Unknown, Unavailable, Unregistered, Maintenance, Unreachable
    ''' </summary>
    Public State As Citrix_Server_State
    Public ServerDelay As Integer
    Public FullName As String
    ''' <summary>
    ''' A numeric code for the address form held in InetAddress, which is separate from the
    ''' IPAddress string.
    ''' </summary>
    Public InetAddressType As Integer
    Public InetAddress As String
    Public TrafficDomainId As Integer

End Class
