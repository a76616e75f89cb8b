''' <summary>
''' A saved report collection file on the server: its file name and description.
''' </summary>
<Serializable()> Public Class ReportDataCollectionHeaderFile
    Public Filename As String
    Public Description As String
End Class
