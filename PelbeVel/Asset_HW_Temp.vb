''' <summary>
''' Inventory record for one temperature sensor, with an Integer reading, a Settings number, part
''' and serial identity, and status as a number and text.
''' </summary>
<Serializable()> Public Class Asset_HW_Temp
    Public deviceID As String
    Public Index As Integer
    Public Name As String
    Public Value As Integer
    Public Settings As Integer
    Public Manufacturer As String
    Public Partnumber As String
    Public SerialNumber As String
    Public Status As Integer
    Public StatusString As String

End Class
