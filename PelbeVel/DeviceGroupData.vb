''' <summary>
''' One row of the devicegroups table.
''' </summary>
<Serializable()> Public Class DeviceGroupData
    Public DeviceGroupID As Integer
    Public DeviceGroupDescription As String
    Public DeviceType As Integer
    Public BindToDeviceType As Boolean
End Class
