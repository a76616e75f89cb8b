''' <summary>
''' Summary of one scan: its GUID, start time, found and not-found counts, and elapsed time in
''' ticks.
''' </summary>
<Serializable()> Public Class ScannerDeviceCollectionInfo
    Public ScanGUID As String
    Public ScanStartTime As DateTime
    Public DiscoveredDevices As Long
    Public NotDiscoveredDevices As Long
    Public DiscoverTimeTicks As Long
End Class

''' <summary>
''' Carries the same figures, plus a Filename.
''' </summary>
<Serializable()> Public Class ScannerNetworkScanInfo
    Public ScanGUID As String
    Public ScanStartTime As DateTime
    Public DiscoverTimeTicks As Long
    Public DiscoveredDevices As Long
    Public NotDiscoveredDevices As Long
    Public Filename As String
End Class
