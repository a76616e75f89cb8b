''' <summary>
''' Resolution of an alert as stored in alerts.resolution; a new alert is active.
''' </summary>
Public Enum AlertStatus
    active = 0
End Enum
