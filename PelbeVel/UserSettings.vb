''' <summary>
''' One user account as kept in the users table.
''' </summary>
<Serializable()> Public Class UserSettings
    Public UserID As Integer
    Public Username As String
    Public Password As String
    Public Firstname As String
    Public Lastname As String
    Public Email As String
    Public MobileNr As String
    Public Role As UserRoles
    Public ChangePassword As Boolean
End Class
