''' <summary>
''' One network agent (remote site collector), as stored in the networkagent table and shown to
''' the console.
''' </summary>
<Serializable()> Public Class NetworkAgentLocalDevice
    Public NetworkAgentID As String
    Public UniqeID As String
    Public HostName As String
    Public AgentIP As String
    Public MacAddress As String
    Public Description As String
    Public State As AgentState
    Public AgentVersion As String
    Public DotNetVersions As List(Of String)
    Public LoginTime As Date
    Public LastAccess As Date
    Public LastStatus As String
    Public SessionID As String
End Class
