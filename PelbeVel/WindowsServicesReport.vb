<Serializable()> Public Class WindowsServicesReport
    Public Description As String 'Report Description
    Public ReportDatetime As DateTime ' Report time

    ''' <summary>
    ''' Baselines starts as Nothing, so assign a list before adding to it.
    ''' </summary>
    Public Baselines As List(Of WindowsServicesBaseline) 'Baselines collection

End Class
