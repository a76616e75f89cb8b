''' <summary>
''' Describes the schedule type of a schedule
''' </summary>
Public Enum ScheduleType
    ''' <summary>
    ''' Schedules the Function once
    ''' </summary>
    Once
    ''' <summary>
    ''' Schedules the function every x minutes
    ''' </summary>
    Minute
    ''' <summary>
    ''' Schedules the Function every x hours
    ''' </summary>
    Hourly
    ''' <summary>
    ''' Schedules the Function every x days
    ''' </summary>
    Dayli
    ''' <summary>
    ''' Schedules the Function once a week
    ''' </summary>
    Weekly
    ''' <summary>
    ''' Schedules the function once a month
    ''' </summary>
    Monthly
    ''' <summary>
    ''' Schedules the Function once a year
    ''' </summary>
    Yearly
End Enum
