''' <summary>
''' Syslog facility numbers (RFC 3164) of the events the server writes itself.
''' </summary>
Public Enum Facilitys
    local0 = 16
    local4 = 20
End Enum
