''' <summary>
''' State of one chart cache timer: its token, whether it runs and its interval in ms.
''' </summary>
<Serializable()> Public Class ChartCacheListData
    Public ChartCacheToken As String
    Public ChartCacheEnabled As Boolean
    Public ChartCacheTimerInterval As Integer
End Class
