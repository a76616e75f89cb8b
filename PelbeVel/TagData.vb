''' <summary>
''' A tag's ID, name and description.
''' </summary>
<Serializable()> Public Class TagData
    Public TagID As String
    Public TagName As String
    Public TagDescription As String
End Class
