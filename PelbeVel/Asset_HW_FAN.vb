''' <summary>
''' Inventory record for one fan of a device, with a Long reading, part and serial identity, and
''' status as both a number and text.
''' </summary>
<Serializable()> Public Class Asset_HW_FAN
    Public deviceID As String
    Public Index As Integer
    Public Name As String
    Public Value As Long
    Public Manufacturer As String
    Public Partnumber As String
    Public SerialNumber As String
    Public Status As Integer
    Public StatusString As String

End Class
