''' <summary>
''' The internal IP net ranges the reports use to tell internal from external addresses.
''' </summary>
<Serializable()> Public Class ReportIPnetCollection
    Public IPnetRanges As New List(Of ReportInternIPData)
End Class
