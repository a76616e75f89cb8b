''' <summary>
''' One stored credential (SNMP community, Windows, VMware, web, Redfish, shell ...), kept in the
''' database and referenced from DeviceSettings by its ID. Port and Timeout are whole numbers,
''' Timeout in milliseconds; 0 means unset and callers put in their own default.
''' </summary>
<Serializable()> Public Class DeviceCredential
    Public ID As String
    Public Name As String
    Public Description As String
    Public CredentialType As DeviceCredentialType
    Public Username As String
    Public Password As String
    Public Domain As String
    Public EnablePassword As String
    Public CommunityRead As String
    Public CommunityWrite As String
    Public ProtocolVersion As Integer
    Public Port As Integer
    Public Timeout As Integer
    ''' <summary>
    ''' For Redfish the text "HTTP" or "HTTPS"; for SNMPv3 the authentication protocol.
    ''' </summary>
    Public AuthProtocol As String
    Public AuthPassword As String
    Public PrivProtocol As String
    Public PrivPassword As String
    Public ContextName As String
End Class
