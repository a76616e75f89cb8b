''' <summary>
''' Result of a file operation on the server; RemoteData holds what was read, when present.
''' </summary>
<Serializable()> Public Class RemoteFileReturnEvent
    Public Status As Boolean
    Public StatusText As String
    Public RemoteDataPresent As Boolean
    Public RemoteData As Object
End Class
