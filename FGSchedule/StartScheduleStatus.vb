''' <summary>
''' Describes the schedule status performing a start
''' </summary>
Public Enum StartScheduleStatus
    ''' <summary>
    ''' Schedulong started succesfuly
    ''' </summary>
    Started
    ''' <summary>
    ''' No date but time defined in schedule
    ''' </summary>
    NoDate
    ''' <summary>
    ''' Date was defined but no time specified in schedule
    ''' </summary>
    NoTime
    ''' <summary>
    ''' Schedule was stopped
    ''' </summary>
    Stopped
    ''' <summary>
    ''' End schedule time reached. Schedule is stopped
    ''' </summary>
    EndScheduleTimeReached
End Enum
