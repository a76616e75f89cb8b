''' <summary>
''' A syslog listener binding as reported by a network agent.
''' The server hands it between the console and the agent without reading it.
''' </summary>
<Serializable()> Public Class SyslogBindingInfo
End Class
