''' <summary>
''' The answer to a console login: the outcome and, when logged in, the session token and the
''' user's role.
''' </summary>
<Serializable()> Public Class UserCredential
    Public Status As UserCredentialsStatus
    Public StatusText As String
    Public UserToken As String
    Public UserID As Integer
    Public Role As UserRoles
    Public ChangePassword As Boolean
End Class
