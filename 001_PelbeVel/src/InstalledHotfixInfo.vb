''' <summary>
''' A hotfix installed on a Windows device.
''' </summary>
<Serializable()> Public Class InstalledHotfixInfo
End Class
