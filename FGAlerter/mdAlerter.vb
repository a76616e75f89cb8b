''' <summary>
''' The alerter the server sends its mail through.
''' </summary>
Public Module mdAlerter
    Public MailAlerter As New clsAlerter
End Module
