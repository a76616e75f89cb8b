''' <summary>
''' One saved alert view: its name, description and the SQL that selects its alerts.
''' </summary>
<Serializable()> Public Class AlertViewSettings
    Public ID As String
    Public Name As String
    Public Description As String
    Public AlertViewSQLString As String
End Class
