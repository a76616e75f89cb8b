''' <summary>
''' A policy template the client saves to and opens from the server's policy folder as XML.
''' </summary>
<Serializable()> Public Class PolicyTemplates
End Class
