''' <summary>
''' A report time window as SetPredefinedReportTime builds it: UTC seconds for the SQL, display
''' text and the DateTime values.
''' </summary>
<Serializable()> Public Class ReportTime
    Public TimeFrom As Long
    Public TimeTo As Long
    Public TimeFromText As String
    Public TimeToText As String
    Public TimeFromDate As DateTime
    Public TimeToDate As DateTime
End Class
