''' <summary>
''' Inventory record for one memory module of a device, carrying deviceID and Index, vendor, part
''' and serial numbers, numeric device type, size, speed, bank location, and status as both a number
''' and text.
''' </summary>
<Serializable()> Public Class Asset_HW_Memory
    Public deviceID As String
    Public Index As Integer
    Public Name As String
    Public Description As String
    Public Manufacturer As String
    Public Partnumber As String
    Public DeviceType As Integer
    Public SerialNumber As String
    Public Size As Long
    Public Speed As Integer
    Public BankLocation As String
    Public Status As Integer
    Public StatusString As String
End Class
