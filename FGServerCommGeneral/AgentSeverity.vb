''' <summary>
''' Severity of a performance alert
''' </summary>
Public Enum AgentSeverity
    Information
    Warning
    Critical
End Enum
