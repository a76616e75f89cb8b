''' <summary>
''' A syslog listener binding to add on a network agent.
''' The server hands it between the console and the agent without reading it.
''' </summary>
<Serializable()> Public Class SyslogBinding
End Class
