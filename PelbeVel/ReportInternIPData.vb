''' <summary>
''' One internal IP net range (ipnets table); start and end are dotted addresses.
''' </summary>
<Serializable()> Public Class ReportInternIPData
    Public IPnetID As Integer
    Public Device As String
    Public Desctription As String
    Public IPnetStart As String
    Public IPnetEnd As String
End Class
