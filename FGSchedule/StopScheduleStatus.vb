''' <summary>
''' Describes the schedule status performing a stop
''' </summary>
Public Enum StopScheduleStatus
    ''' <summary>
    ''' Scheduling hasn't been started
    ''' </summary>
    NotStarted
    ''' <summary>
    ''' Stopped succesfuly
    ''' </summary>
    Stopped
End Enum
