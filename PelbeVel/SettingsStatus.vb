''' <summary>
''' Result of saving a configuration: success and a message.
''' </summary>
<Serializable()> Public Class SettingsStatus
    Public Status As Boolean
    Public StatusText As String
End Class
