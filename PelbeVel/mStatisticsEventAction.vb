''' <summary>
''' One IP security action: an address range in INET_ATON form, from IPRangeStart to IPRangeEnd
''' inclusive.
''' </summary>
<Serializable()> Public Class mStatisticsEventAction
    Public LogMessageName As String
    Public IPRangeStart As Long
    Public IPRangeEnd As Long
End Class
