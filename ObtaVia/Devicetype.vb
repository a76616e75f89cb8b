''' <summary>
''' Integer-backed enumeration of four device kinds, valued 0 through 3.
''' </summary>
Public Enum Devicetype As Integer
    PIX = 0
    IOS = 1
    IOSSWITCH = 2
    CISCOVPN = 3
End Enum
