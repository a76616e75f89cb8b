''' <summary>
''' The device types the server knows.
''' </summary>
<Serializable()> Public Class mDeviceTypesCollection
    Inherits List(Of mDeviceTypes)
End Class
