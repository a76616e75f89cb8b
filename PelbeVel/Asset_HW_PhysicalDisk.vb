''' <summary>
''' Inventory record for one physical disk, carrying Index and deviceID, vendor, part and serial
''' numbers, a type string, size, bay location, and status as a number and text.
''' </summary>
<Serializable()> Public Class Asset_HW_PhysicalDisk
    Public Index As Integer
    Public deviceID As String
    Public Name As String
    Public Description As String
    Public Manufacturer As String
    Public PartNumber As String
    Public SerialNumber As String
    Public Type As String
    Public Size As Long
    Public BayLocation As String
    Public Status As Integer
    Public StatusString As String

End Class
