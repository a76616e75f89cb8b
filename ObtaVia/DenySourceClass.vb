' Plain state holder for a denied connection: source and destination address and port, protocol
' type, acknowledgement flag and deny count, all kept as strings.
Imports PelbeVel.modGeneral
Public Class DenySourceClass
    Public sourceip As String
    Public sourceport As String
    Public destip As String
    Public destport As String
    Public prototype As String
    Public Ack As String
    Public denycount As String
End Class
