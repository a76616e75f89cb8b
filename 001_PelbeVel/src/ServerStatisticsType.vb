''' <summary>
''' None is 0, the value an unset field of this type holds.
''' </summary>
Public Enum ServerStatisticsType
  None
  TotalSyslogWrites
  TotalSyslogWritesDB
  CpuPerformance
End Enum
