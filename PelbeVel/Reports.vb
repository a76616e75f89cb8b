Public Enum SeverityTypes
  ' 0=Emergency [EMERG], 1=Alert [ALERT], 2=Critical [CRIT],
  SyslogEmergency = 0
  SyslogAlert = 1
  SyslogCritical = 2

  ' 3=Error [ERR], 4=Warning [WARNING], 5=Notice [NOTICE],
  SyslogError = 3
  SyslogWarning = 4
  SyslogNotice = 5

  ' 6=Informational [INFO], 7=Debug [DEBUG]
  SyslogInformational = 6
  SyslogDebug = 7

  ' EventLog
  EvtLogError
  EvtLogWarning
  EvtLogInformation
  EvtLogSuccessAudit
  EvtLogFailureAudit

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Alert = SyslogAlert
  Critical = SyslogCritical
  Warning = SyslogWarning
  Notice = SyslogNotice
  Informational = SyslogInformational
  Information = SyslogInformational
  Info = SyslogInformational
  Audit_Success = EvtLogSuccessAudit
  SEVERITYTYPE_CRITICAL = SyslogAlert
  SEVERITYTYPE_WARNING = SyslogWarning
  SEVERITYTYPE_CLEAR = SyslogInformational

  minor = 13
  Visable
  LogAlways
End Enum

Public Enum ViewType
  Events = 0
  Alerts = 1
  AdvancedSearchEvents = 2
  ForensicsEvents = 3
  StatEvents = 4
End Enum

  Public Enum TemplateType
    EventLog = 0
    DeviceSettings = 1
    SNMPEventLog = 2
    SNMPMonitor = 3
    MonitorDefinition = 4
  End Enum
