''' <summary>
''' The performance counters a server samples
''' </summary>
Public Class PerfmonCollection
    Inherits List(Of PerformanceClass)
End Class
