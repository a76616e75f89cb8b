''' <summary>
''' A hotfix installed on a Windows device.
''' </summary>
<Serializable()> Public Class InstalledHotfixInfo
    Public HotFixID As String
    Public Description As String
    Public InstalledOn As String
End Class
