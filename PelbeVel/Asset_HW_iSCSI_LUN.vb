''' <summary>
''' Inventory record for one iSCSI LUN, with LUN number, size, free and used space, a used
''' percentage, a numeric RAID type and status.
''' </summary>
Public Class Asset_HW_iSCSI_LUN
    Public deviceID As String
    Public Index As Integer
    Public Name As String
    Public lunID As Integer
    Public Size As Long
    Public FreeSpace As Long
    Public UsedSpace As Long
    Public UsedPercent As Integer
    Public RaidType As Integer
    Public Status As Integer
    Public StatusString As String

End Class
