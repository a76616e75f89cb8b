''' <summary>
''' A saved monitor definition file and its description.
''' </summary>
<Serializable()> Public Class MonitorDefinitionCollectionHeaderFile
    Public Filename As String
    Public Description As String
End Class
