''' <summary>
''' The data of a ServicesBaseline schedule: the devices (by ID) and device groups whose
''' Windows services get a baseline.
''' </summary>
<Serializable()> Public Class SchWindowsServicesBaselineSettings
    Public Devices As New List(Of String)
    Public DeviceGroups As New List(Of Integer)
End Class
