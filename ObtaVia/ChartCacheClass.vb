Imports PelbeVel
Imports PelbeVel.getDataSQLModule


#Region "ChartCache"
''' <summary>
''' Pairs a chart token with its ReportData and its last query time.
''' </summary>
Public Class ChartCacheClass
    Public chartToken As String
    Public chartData As ReportData
    Public LastQueryTime As Long
End Class
#End Region
