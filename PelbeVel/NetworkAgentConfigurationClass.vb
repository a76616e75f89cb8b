''' <summary>
''' A network agent's configuration.
''' The server hands it between the console and the agent without reading it.
''' </summary>
<Serializable()> Public Class NetworkAgentConfigurationClass
End Class
