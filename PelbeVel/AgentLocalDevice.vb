''' <summary>
''' What the console is told about one Windows agent and the device it runs on.
''' </summary>
<Serializable()> Public Class AgentLocalDevice
    Public Name As String
    Public Hostname As String
    Public DeviceID As String
    Public AgentIP As String
    Public DeviceGroup As String
    Public State As DeviceState
    Public Status As DeviceStatus
    Public AgentStatus As AgentState
    Public AgentVersion As String
    Public AgentUpdateURL As String
    Public DotNetVersions As List(Of String)
    Public LoginTime As Date
    Public LastAccess As Date
    Public LastStatus As String
    Public SessionID As String
End Class
