''' <summary>
''' Enumerations for scheduled jobs: the action a schedule runs, its run state, how often it
''' repeats, how its start time and report range are chosen, and weekday and month numbers. Most use
''' implicit numbering from zero, so inserting a member shifts every later value; ScheduleWeekday
''' and ScheduleMonth start at 1.
''' </summary>
Public Enum ScheduleActions
  SaveAllStatistics
  ClearAllStatistics
  SaveAllSettings
  getstatistics
  checkspace
  InstantReport
  ReportCollection
  FirmwareUpdate
  ConfigurationBackup
  IamAlive

  MaintenanceMode
  RebootDevice
  ServicesBaseline

  NetworkScanning

  GETPUBLICSERVERINFO
End Enum

Public Enum ScheduleStatus
  Running
  Stopped
  Waiting
  Failed
  Disabled
  Notstarted
End Enum

Public Enum ScheduleInterval
  RunOnce
  Daily
  Weekly
  Monthly
  Yearly
  Hourly
  Minutes
End Enum

Public Enum ScheduleSubInterval
  None
  WeekDay

End Enum

Public Enum ScheduleDateTimeType
  Now
  ByDateTime
End Enum

Public Enum LocalDateTimeType
  PredefinedTimeRange
  ManualTimeRange
End Enum

Public Enum PredefinedReportTime
  Today
  Yesterday
  Last2Days
  Last7Days
  Last7DaysSliding
  LastWeek
  Last14Days
  Last30Days
  LastMonth
  Last24Hours
  Past48Hours
  Past2Month
  Past3Month
  Past4Month
  Past5Month
  Past6Month

  ''' <summary>
  ''' The blank line does not restart numbering: LastHour is 16, right after Past6Month at 15, and
  ''' the Realtime_Hour alias below also equals 16.
  ''' </summary>
  LastHour
  Last2Hours
  Last3Hours
  Last6Hours
  Last12Hours
  Last18Hours
  Last5Minutes
  Last10Minutes
  Last15Minutes
  Last30Minutes
  Last45Minutes
  ByDateTime_Day  ' = Day
  ByDateTime_Month  ' = month

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Realtime_Hour = LastHour
End Enum

Public Enum ScheduleWeekday
  Monday = 1
  Tuesday = 2
  Wednesday = 3
  Thursday = 4
  Friday = 5
  Saturday = 6
  Sunday = 7
End Enum

Public Enum ScheduleMonth
  January = 1
  February = 2
  March = 3
  April = 4
  May = 5
  June = 6
  July = 7
  August = 8
  September = 9
  October = 10
  November = 11
  December = 12
End Enum
