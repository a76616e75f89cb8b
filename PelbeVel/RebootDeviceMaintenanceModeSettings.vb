''' <summary>
''' The data of a RebootDevice schedule: the devices and groups to reboot, and whether they
''' enter maintenance mode first (RebootMaintenanceMode).
''' </summary>
<Serializable()> Public Class RebootDeviceMaintenanceModeSettings
    Inherits MaintenanceModeSettings
    Public RebootMaintenanceMode As MaintenanceMode
End Class
