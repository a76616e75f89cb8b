''' <summary>
''' Size of a storage (disk, volume, datastore) of a device.
''' </summary>
<Serializable()> Public Class StorageData
    Public ID As Long
    Public totalstorage As Double
    Public usedstorage As Double
    Public freestorage As Double
    Public Loss As Integer
    ''' <summary>
    ''' UTC time in seconds of the reading.
    ''' </summary>
    Public LastCheck As Long
End Class
