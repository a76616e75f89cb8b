Public Enum MonitorDataType
  Numeric
  Text
  Gauge
  Delta

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  NumericType = Numeric
  ValueBased = Numeric
  TextBased = Text
  Counter = Delta
  Absolute = Numeric
  TextualType = Text

  Int = 4
  ValueTextBased
  Calculated
End Enum

''' <summary>
''' Down is 0, which is also the default value of an unset MonitorStatus.
''' </summary>
Public Enum MonitorStatus
  Down
  Up
  ThresholdReached
  NotActive

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  OK = Up
  Disabled = NotActive

  Unknown = 4
  [Default]
  Normal
  Warning
  Critical
  NotAvaiable
  Performance
End Enum

Public Enum MonitorAgentType
  SNMP
  WMI
  WINRM
  PORT
  VMWARE
  REDFISH

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  SNMPAgent = SNMP
  SNMP1_V2 = SNMP
  WMIMon = WMI
  Powershell = WINRM
  VMWareDsMon = VMWARE
  SNMPMon = SNMP
  Agent_win = WMI
  Agent_powershell = WINRM
  Agent_tcpPort = PORT
  Agent_ESXHost = VMWARE

  None = 6
  CORE
  NetworkAgent
  SyslogAgent
  WSA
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

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Division = Divide
  Multiplication = Multiply
  AbsoluteValue = None

  Addig = 3
  NewValue
  PercentageValue
  ValuesPerSecond
End Enum

Public Enum ScaleFormat
  None
  Text
  TimeFormat
  PrettyTimeFormat
End Enum
