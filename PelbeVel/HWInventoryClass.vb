''' <summary>
''' Hardware and software identity of one device, read by the server's own SNMP inventory or
''' returned by a Windows agent.
''' </summary>
<Serializable()> Public Class HWInventoryClass
    Public DeviceVendor As String
    Public DeviceModel As String
    Public SerialNumber As String
    Public SoftwareVersion As String
    Public ProductVersion As String
End Class
