''' <summary>
''' A set of monitor definitions, saved as TemplateID.mdef in the monitor definition folder.
''' </summary>
<Serializable()> Public Class MonitorDefinitionCollectionHeader
    Public TemplateID As String
    Public Description As String
End Class
