''' <summary>
''' General information about the running server for the console.
''' </summary>
<Serializable()> Public Class ServerInfoData
    Public ServerName As String
    Public RegistrationNr As String
    Public ServerUpTime As String
    Public ActiveDevices As Integer
    Public ActiveAgents As Integer
    Public DNSCacheCount As Integer
    Public DatabaseDebugState As String
End Class
