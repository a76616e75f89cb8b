''' <summary>
''' None is 0, the value an unset field of this type holds.
''' </summary>
Public Enum ServerStatisticsType
  None
  TotalSyslogWrites
  TotalSyslogWritesDB
  CpuPerformance
  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  CPUPercent = CpuPerformance
  Syslogwrites = TotalSyslogWrites
  ServerNewSyslogMessages = TotalSyslogWrites

  Memory = 4
End Enum
