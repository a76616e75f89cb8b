''' <summary>
''' Wraps a single TagID string.
''' </summary>
<Serializable()> Public Class Asset_Roles
    Public TagID As String
End Class
