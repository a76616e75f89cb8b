' Plain record of one granted device's host name, address, type, location and identifier.
Option Strict On
Option Explicit On

Public Class GrantedDeviceClass
    Public Hostname As String
    Public IPAddress As String
    Public DeviceType As String     ' Firewall/Router/VPN/IDS/Server/Workstation/Unmanaged
    Public Location As String
    Public deviceID As String
End Class
