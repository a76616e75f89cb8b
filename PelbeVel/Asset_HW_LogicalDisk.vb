''' <summary>
''' Inventory record for one logical disk, with total, free and used space as separate Long fields,
''' plus file system, numeric media type and serial number.
''' </summary>
<Serializable()> Public Class Asset_HW_LogicalDisk
    Public deviceID As String
    Public Name As String
    Public Description As String
    Public Totalsize As Long
    Public FreeSpace As Long
    Public UsedSpace As Long
    Public FileSystem As String
    Public MediaType As Integer
    Public SerialNumber As String

End Class
