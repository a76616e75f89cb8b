''' <summary>
''' The saved alert views, as the server reads them from its alert view table.
''' </summary>
<Serializable()> Public Class AlertViewCollection
    Inherits List(Of AlertViewSettings)
End Class
