''' <summary>
''' Describes a Windows service together with its WindowsServiceInstallState value.
''' </summary>
<Serializable()> Public Class WindowsServiceInstallInfo
    Public DisplayName As String
    Public StartMode As String
    Public State As String
    Public Name As String
    Public Description As String
    Public InstallState As WindowsServiceInstallState
End Class
