''' <summary>
''' Memory of a device, physical or virtual.
''' </summary>
<Serializable()> Public Class MemoryData
    Public totalmemory As Double
    Public usedmemory As Double
    Public freememory As Double
    Public usedmemoryPercent As Double
    Public freememoryPercent As Double
    ''' <summary>
    ''' UTC time in seconds of the reading.
    ''' </summary>
    Public LastCheck As Long
End Class
