''' <summary>
''' Outcome of an operation: a success flag, a message text and a list of output strings that starts
''' empty.
''' </summary>
<Serializable()> Public Class ActionResult
    Public Status As Boolean
    Public StatusText As String
    Public DataString As New List(Of String)
End Class
