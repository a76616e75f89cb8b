''' <summary>
''' A software package installed on a Windows device.
''' </summary>
<Serializable()> Public Class InstalledSoftwareInfo
End Class
