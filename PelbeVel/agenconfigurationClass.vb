''' <summary>
''' A Windows agent's configuration, read from and written to the agent.
''' </summary>
<Serializable()> Public Class agenconfigurationClass
    Public AgentUpdateURL As String
End Class
