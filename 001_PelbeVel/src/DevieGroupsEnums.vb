Public Enum MonitorDataType
  Numeric
  Text
  Gauge
  Delta
End Enum

''' <summary>
''' Down is 0, which is also the default value of an unset MonitorStatus.
''' </summary>
Public Enum MonitorStatus
  Down
  Up
  ThresholdReached
  NotActive
End Enum

Public Enum MonitorAgentType
  SNMP
  WMI
  WINRM
  PORT
  VMWARE
  REDFISH
End Enum

Public Enum MaintenanceMode
  None = 0
  Manual
  Scheduled
End Enum

Public Enum ScaleType
  None
  Divide
  Multiply
End Enum

Public Enum ScaleFormat
  None
  Text
  TimeFormat
  PrettyTimeFormat
End Enum
