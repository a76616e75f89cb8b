''' <summary>
''' Inventory record for one power supply of a device, with part and serial identity, a numeric PSU
''' type, input and output watts, and status as both a number and text.
''' </summary>
<Serializable()> Public Class Asset_HW_PowerSupply
    Public deviceID As String
    Public Index As Integer
    Public Name As String
    Public Description As String
    Public Manufacturer As String
    Public Partnumber As String
    Public PSUType As Integer
    Public SerialNumber As String
    Public InputWatts As Long
    Public OutputWatts As Long
    Public Status As Integer
    Public StatusString As String
End Class
