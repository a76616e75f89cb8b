''' <summary>
''' All device groups, as read by GetAllDeviceGroups.
''' </summary>
<Serializable()> Public Class DeviceGroupCollection
    Public DeviceGroups As New List(Of DeviceGroupData)
End Class
