''' <summary>
''' A syslog log configuration of a network agent.
''' The server hands it between the console and the agent without reading it.
''' </summary>
<Serializable()> Public Class SyslogLogConfiguration
End Class
