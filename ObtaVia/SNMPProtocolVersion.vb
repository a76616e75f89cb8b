''' <summary>
''' SNMP version numbers as kept in DeviceSettings.SNMPVersion; 0 means not set.
''' </summary>
Public Enum SNMPProtocolVersion
    Ver2c = 2
End Enum
