''' <summary>
''' The data of a MaintenanceMode schedule: the devices (by ID) and device groups to put in
''' maintenance, either open-ended (ManualMaintenanceMode) or until the end of
''' MaintenanceTimeRange.
''' </summary>
<Serializable()> Public Class MaintenanceModeSettings
    Public Description As String
    Public Devices As New List(Of String)
    Public DeviceGroups As New List(Of Integer)
    Public ManualMaintenanceMode As Boolean
    Public MaintenanceTimeRange As PredefinedTimeRange
End Class
