''' <summary>
''' A software package installed on a Windows device.
''' </summary>
<Serializable()> Public Class InstalledSoftwareInfo
    Public Name As String
    Public Version As String
    Public Vendor As String
    Public InstallDate As String
End Class
