''' <summary>
''' Result of adding a device: State is True when it was added, else ErrorString says why.
''' </summary>
<Serializable()> Public Class AddDeviceError
    Public State As Boolean
    Public ErrorString As String
End Class
