''' <summary>
''' The settings of several devices, as handed out by getDeviceSettingsCollection.
''' </summary>
<Serializable()> Public Class DeviceSettingsCollection
    Inherits List(Of DeviceSettings)
End Class
