''' <summary>
''' Inventory record for one RAID array, with size, free and used space, a numeric RAID type and
''' status.
''' </summary>
Public Class Asset_HW_Raid
    Public deviceID As String
    Public Index As Integer
    Public Name As String
    Public Size As Long
    Public FreeSpace As Long
    Public UsedSpace As Long
    Public RaidType As Integer
    Public Status As Integer
    Public StatusString As String

End Class
