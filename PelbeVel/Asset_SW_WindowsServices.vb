''' <summary>
''' One Windows service seen on a device, with its address, names, description, start mode, state,
''' path and user name.
''' </summary>
<Serializable()> Public Class Asset_SW_WindowsServices
    Public DeviceID As String
    Public IPAddress As String
    Public Name As String
    Public DisplayName As String
    Public Description As String
    Public StartMode As String
    Public State As String
    Public Path As String
    Public Username As String
End Class
