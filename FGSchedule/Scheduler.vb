' Runs one timed schedule. Settings are loaded through Settings or AddSchedule, then
' StartScheduler works out the first run time and starts a one-minute timer, and each Timer_Event
' tick compares the clock with the stored start time. When the start minute is reached it raises
' ScheduleEvent and moves the start forward by Every units of the interval, while start times
' already passed are moved forward from now without firing. StartScheduler and StopScheduler write
' status into the shared ScheduleSettings object, so one has to be set through Settings or the
' one-argument AddSchedule before starting.
Imports PelbeVel
Imports FGSchedule.Scheduler
Imports System.Timers

<Serializable>
Public Class Scheduler

    ''' <summary>
    ''' Set each time a run fires and passed to handlers as LastDate.
    ''' </summary>
    Private mlastTime As DateTime
    ''' <summary>
    ''' Next run time; Timer_Event compares every tick against it and moves it forward after each
    ''' run.
    ''' </summary>
    Private mStartDateTime As DateTime
    ''' <summary>
    ''' DateTime.MinValue means the schedule has no end.
    ''' </summary>
    Private mEndDateTime As DateTime
    Private mScheduleDateTime As DateTime
    ''' <summary>
    ''' Count of interval units between runs; weekly schedules turn it into 7 * Every days.
    ''' </summary>
    Private mEvery As Long
    Private mScheduleinterval As ScheduleInterval
    Private mScheduleDateTimeType As ScheduleDateTimeType

    Private mDescription As String
    Private mStatus As String
    Private mAction As ScheduleActions
    Private mOccurence As Boolean
    Private mDay As Integer
    Private mHour As Integer
    Private mMinute As Integer
    ''' <summary>
    ''' AddSchedule(Settings) replaces this with the settings object's own list, so both share one
    ''' instance.
    ''' </summary>
    Private mWeekdays As New List(Of ScheduleWeekday)
    Private mMonths As New List(Of ScheduleMonth)

    Public ScheduleSettings As ScheduleSettings

    ''' <summary>
    ''' A fresh GUID for each instance unless ScheduleID is set; it is the first argument of
    ''' ScheduleEvent.
    ''' </summary>
    Public mscheduleID As String = Guid.NewGuid.ToString()

    Public Event ScheduleEvent(ScheduleID As String, Datenow As DateTime, LastDate As DateTime, Description As String, Action As ScheduleActions)
    Public Event ScheduleError(ErrorEvent As String)
    Public Event ScheduleUpdate()
    ''' <summary>
    ''' StartScheduler sets a 60000 ms interval; Elapsed runs Timer_Event on a thread-pool thread,
    ''' so every event raised from a tick reaches handlers off the caller's thread.
    ''' </summary>
    Public SchTimer As New Timer

    ReadOnly Property StartTime As DateTime
        Get
            Return mStartDateTime
        End Get
    End Property


    ReadOnly Property Every As Long
        Get
            Return mEvery
        End Get
    End Property

    ReadOnly Property Description As String
        Get
            Return mDescription
        End Get

    End Property

    Public Property ScheduleID As String
        Set(value As String)
            mscheduleID = value
        End Set
        Get
            Return mscheduleID.ToString

        End Get
    End Property

    ReadOnly Property ScheduleInterval As ScheduleInterval
        Get
            Return mScheduleinterval
        End Get
    End Property

    ReadOnly Property Status As String
        Get
            Return mStatus
        End Get
    End Property


    ReadOnly Property LastTime As DateTime
        Get
            Return mlastTime
        End Get
    End Property
    ''' <summary>
    ''' The setter copies the core fields but leaves months, weekdays, day, hour and minute as they
    ''' were, unlike AddSchedule(Settings).
    ''' </summary>
    Property Settings() As ScheduleSettings
        Get
            Return ScheduleSettings
        End Get

        Set(value As ScheduleSettings)
            ScheduleSettings = value
            mStartDateTime = value.StartdateTime
            mEndDateTime = value.EndDateTime
            mDescription = value.Description
            mScheduleinterval = value.Interval
            mScheduleDateTimeType = value.ScheduleDatetimeType
            mAction = value.Action
            mEvery = value.Every
        End Set
    End Property

    ''' <summary>
    ''' Fixes the first run time from the date-time type and interval, writes it back into
    ''' ScheduleSettings so Settings reports the same value, and starts the timer; failures stop the
    ''' timer, raise ScheduleError and return Stopped.
    ''' </summary>
    Public Function StartScheduler() As StartScheduleStatus
        Try
            ' An end of DateTime.MinValue counts as open-ended, so such schedules always pass this
            ' test.
            If mEndDateTime = DateTime.MinValue Or mEndDateTime > Date.Now Then
                ' The handler is removed before it is added, so repeated calls keep one
                ' Timer_Event run per tick.
                RemoveHandler SchTimer.Elapsed,
                    AddressOf Timer_Event
                AddHandler SchTimer.Elapsed,
                    AddressOf Timer_Event
                ' With type Now the first run is one interval from the current time, for example
                ' Hourly with Every 3 started at 09:10 gives 12:10; RunOnce is placed one minute
                ' ahead, and Weekly falls into Case Else, keeping the start it already had.
                If mScheduleDateTimeType = ScheduleDateTimeType.Now Then
                    Select Case ScheduleInterval
                        Case ScheduleInterval.RunOnce
                            mStartDateTime = DateAdd(DateInterval.Minute, 1, Date.Now)
                            ScheduleSettings.StartdateTime = mStartDateTime
                        Case ScheduleInterval.Minutes
                            mStartDateTime = DateAdd(DateInterval.Minute, mEvery, Date.Now)
                            ScheduleSettings.StartdateTime = mStartDateTime
                        Case ScheduleInterval.Hourly
                            mStartDateTime = DateAdd(DateInterval.Hour, mEvery, Date.Now)
                            ScheduleSettings.StartdateTime = mStartDateTime
                        Case ScheduleInterval.Daily
                            mStartDateTime = DateAdd(DateInterval.Day, mEvery, Date.Now)
                            ScheduleSettings.StartdateTime = mStartDateTime
                        Case ScheduleInterval.Monthly
                            mStartDateTime = DateAdd(DateInterval.Month, mEvery, Date.Now)
                            ScheduleSettings.StartdateTime = mStartDateTime
                        Case ScheduleInterval.Yearly
                            mStartDateTime = DateAdd(DateInterval.Year, mEvery, Date.Now)
                            ScheduleSettings.StartdateTime = mStartDateTime
                        Case Else

                    End Select
                ElseIf mScheduleDateTimeType = ScheduleDateTimeType.ByDateTime Then
                    If ScheduleInterval = ScheduleInterval.RunOnce Then  'seçili seçeneğe göre ileriye dönük zaman hesaplama yap
                        ' A run-once time that is already past can never be reached, so the start
                        ' is refused without starting the timer.
                        If mStartDateTime > Date.Now Then
                            'devam et
                        Else
                            RaiseEvent ScheduleError("Schedule has gone")
                            ScheduleSettings.status = ScheduleStatus.Stopped
                            RaiseEvent ScheduleUpdate()
                            Return StartScheduleStatus.EndScheduleTimeReached
                        End If

                    ElseIf ScheduleInterval = ScheduleInterval.Hourly Then
                        ' Hourly schedules ignore the given start and next run Every hours from
                        ' now.
                        mStartDateTime = DateAdd(DateInterval.Hour, mEvery, Date.Now)
                    ElseIf ScheduleInterval = ScheduleInterval.Minutes Then

                    ElseIf ScheduleInterval = ScheduleInterval.Monthly Then

                        Dim monthnow As Integer = Date.Now.Month
                        mMonths.Sort()
                        For Each mon As ScheduleMonth In mMonths
                            If mon >= monthnow Then
                                Exit For
                            End If
                        Next
                    ElseIf ScheduleInterval = ScheduleInterval.Weekly Then

                    ElseIf ScheduleInterval = ScheduleInterval.Yearly Then

                    ElseIf ScheduleInterval = ScheduleInterval.Daily Then
                        Dim datenow As DateTime = Date.Now

                        ' A daily start in the past keeps only its time of day: started yesterday
                        ' at 08:30 with the clock at 14:00, today's 08:30 is also past, so the
                        ' next run becomes tomorrow at 08:30.
                        If mStartDateTime < datenow Then


                            Dim tmpDateTime As New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
                            tmpDateTime = tmpDateTime.Add(mStartDateTime.TimeOfDay)
                            mStartDateTime = tmpDateTime
                            If mStartDateTime < datenow Then
                                mStartDateTime = DateAdd(DateInterval.Day, 1, mStartDateTime)
                            End If

                            ScheduleSettings.StartdateTime = mStartDateTime
                        End If
                    End If
                End If

                ' Ticks come once a minute, so run times are detected only to the minute.
                SchTimer.Interval = 60000
                SchTimer.Start()

                ' Setting Running and raising ScheduleUpdate lets listeners refresh after every
                ' successful start.
                ScheduleSettings.status = ScheduleStatus.Running
                RaiseEvent ScheduleUpdate()

                Return StartScheduleStatus.Started
            Else
                ' Reached when the end time has already passed; the schedule is marked Stopped
                ' without touching the timer.
                If mEndDateTime < Date.Now Then
                    ScheduleSettings.status = ScheduleStatus.Stopped
                    RaiseEvent ScheduleUpdate()
                    Return StartScheduleStatus.EndScheduleTimeReached
                End If
            End If
        Catch ex As Exception
            ' A missing ScheduleSettings object, for example, ends up here as a
            ' NullReferenceException message.
            SchTimer.Stop()
            RaiseEvent ScheduleError(ex.Message)
            Return StartScheduleStatus.Stopped
        End Try

    End Function

    ''' <summary>
    ''' Fires ScheduleEvent at once without moving the start or setting the last run time, so the
    ''' timed schedule is unaffected; a handler that throws makes it return False.
    ''' </summary>
    Public Function Runnow() As Boolean
        Try
            RaiseEvent ScheduleEvent(mscheduleID.ToString, Date.Now, LastTime, mDescription, mAction)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Only a running timer raises ScheduleUpdate; a timer that never started is marked Disabled
    ''' silently and reports NotStarted.
    ''' </summary>
    Public Function StopScheduler() As StopScheduleStatus

        If SchTimer.Enabled = True Then
            SchTimer.Enabled = False
            ScheduleSettings.status = ScheduleStatus.Stopped
            RaiseEvent ScheduleUpdate()
            Return StopScheduleStatus.Stopped
        ElseIf SchTimer.Enabled = False Then
            ScheduleSettings.status = ScheduleStatus.Disabled
            Return StopScheduleStatus.NotStarted
        End If

    End Function




    ''' <summary>
    ''' Sets only the core fields; ScheduleSettings and the date-time type stay as they were, so
    ''' StartScheduler still needs a settings object set by other means.
    ''' </summary>
    Public Function AddSchedule(inStartdateTime As DateTime, inEndDateTime As DateTime, inDescription As String, inAction As ScheduleActions, inEvery As Long, inInterval As ScheduleInterval) As String
        Try


            mStartDateTime = inStartdateTime
            mEndDateTime = inEndDateTime
            mDescription = inDescription
            mScheduleinterval = inInterval
            mAction = inAction
            mEvery = inEvery
            Return mscheduleID.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Copies every field from the settings object and keeps the object itself, so later status and
    ''' start-time writes land in the caller's instance.
    ''' </summary>
    Public Function AddSchedule(Settings As ScheduleSettings) As String
        Try
            ScheduleSettings = Settings
            mStartDateTime = Settings.StartdateTime
            mEndDateTime = Settings.EndDateTime
            mDescription = Settings.Description
            mScheduleinterval = Settings.Interval
            mScheduleDateTimeType = Settings.ScheduleDatetimeType
            mAction = Settings.Action
            mEvery = Settings.Every
            mMonths = Settings.Months
            mWeekdays = Settings.Weekdays
            mDay = Settings.Day
            mHour = Settings.Hour
            mMinute = Settings.Minute

            Return mscheduleID.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function


    Public Function DelSchedule(Schedule As String) As Boolean

    End Function




    ''' <summary>
    ''' Runs on each one-minute tick: a zero minute difference from the start fires the run and
    ''' steps the start forward, a positive one moves the start on without firing or stops the
    ''' schedule, and a negative one (start still ahead) does nothing.
    ''' </summary>
    Private Sub Timer_Event(sender As Object, e As ElapsedEventArgs)
        Dim minutesPastStart As Long
        Dim datenow As DateTime = Date.Now
        Dim startdatenow As DateTime = Date.Now
        Dim newdate As DateTime
        Try
            ' For a start of 10:05:00 and a tick at 10:05:30 the difference is 0, which counts as
            ' the run time.
            minutesPastStart = DateDiff(DateInterval.Minute, mStartDateTime, datenow)
            If minutesPastStart = 0 Then
                ' With type Now the next run is measured from the current time, so the delay
                ' between start minute and tick carries into later runs.
                If mScheduleDateTimeType = ScheduleDateTimeType.Now Then

                    Select Case mScheduleinterval
                        Case ScheduleInterval.Daily
                            newdate = DateAdd(DateInterval.Day, mEvery, Date.Now)
                        Case ScheduleInterval.Hourly
                            newdate = DateAdd(DateInterval.Hour, mEvery, Date.Now)
                        Case ScheduleInterval.Minutes
                            newdate = DateAdd(DateInterval.Minute, mEvery, Date.Now)
                        Case ScheduleInterval.Monthly
                            newdate = DateAdd(DateInterval.Month, mEvery, Date.Now)
                        Case ScheduleInterval.Weekly
                            newdate = DateAdd(DateInterval.Day, 7 * mEvery, Date.Now)
                        Case ScheduleInterval.Yearly
                            newdate = DateAdd(DateInterval.Year, mEvery, Date.Now)
                        ' For RunOnce newdate keeps its default value, so the start written below
                        ' is DateTime.MinValue; StopScheduler raises ScheduleUpdate before
                        ' ScheduleEvent fires.
                        Case ScheduleInterval.RunOnce
                            mStartDateTime = DateTime.MinValue
                            mEndDateTime = DateTime.MinValue
                            StopScheduler()

                    End Select
                    mlastTime = DateAndTime.Now
                    mStartDateTime = newdate
                    ScheduleSettings.StartdateTime = mStartDateTime

                    ' Keeps the settings object in step with the fields so Settings shows the next
                    ' and last runs.
                    ScheduleSettings.LastDatetime = mlastTime

                    RaiseEvent ScheduleEvent(mscheduleID.ToString, DateAndTime.Now, LastTime, mDescription, mAction)
                ElseIf mScheduleDateTimeType = ScheduleDateTimeType.ByDateTime Then
                    ' ByDateTime steps from the previous start rather than from now, so a daily
                    ' 08:30 run stays at 08:30 whatever second the tick came at.
                    Select Case mScheduleinterval
                        Case ScheduleInterval.Daily
                            newdate = DateAdd(DateInterval.Day, mEvery, mStartDateTime)
                        Case ScheduleInterval.Hourly
                            newdate = DateAdd(DateInterval.Hour, mEvery, mStartDateTime)
                        Case ScheduleInterval.Minutes
                            newdate = DateAdd(DateInterval.Minute, mEvery, mStartDateTime)
                        Case ScheduleInterval.Monthly
                            newdate = DateAdd(DateInterval.Month, mEvery, mStartDateTime)
                        Case ScheduleInterval.Weekly
                            newdate = DateAdd(DateInterval.Day, 7 * mEvery, mStartDateTime)
                        Case ScheduleInterval.Yearly
                            newdate = DateAdd(DateInterval.Year, mEvery, mStartDateTime)
                        Case ScheduleInterval.RunOnce
                            mStartDateTime = DateTime.MinValue
                            mEndDateTime = DateTime.MinValue
                            StopScheduler()
                    End Select
                    mlastTime = DateAndTime.Now
                    mStartDateTime = newdate
                    ScheduleSettings.StartdateTime = mStartDateTime
                    ScheduleSettings.LastDatetime = mlastTime

                    RaiseEvent ScheduleEvent(mscheduleID.ToString, DateAndTime.Now, LastTime, mDescription, mAction)
                End If
            Else
                ' A run-once schedule whose start minute was not hit on a tick is stopped with an
                ' error instead of being moved.
                If mScheduleinterval = ScheduleInterval.RunOnce Then
                    If mStartDateTime < datenow Then
                        StopScheduler()
                        RaiseEvent ScheduleError("Schedule Stopped : " & mDescription & " - because the time for the schedule event has already happened 'Run Once'.")
                    End If

                ElseIf minutesPastStart > 0 Then
                    ' A missed start is pushed forward from now without firing ScheduleEvent; for
                    ' example Hourly with Every 1, start 09:00 and a tick at 09:07 give 10:07;
                    ' ScheduleSettings.StartdateTime is not updated on this path.
                    If mEndDateTime = DateTime.MinValue Or mEndDateTime > Date.Now Then
                        Select Case mScheduleinterval
                            Case ScheduleInterval.Daily
                                newdate = DateAdd(DateInterval.Day, mEvery, Date.Now)
                            Case ScheduleInterval.Hourly
                                newdate = DateAdd(DateInterval.Hour, mEvery, Date.Now)
                            Case ScheduleInterval.Minutes
                                newdate = DateAdd(DateInterval.Minute, mEvery, Date.Now)
                            Case ScheduleInterval.Monthly
                                newdate = DateAdd(DateInterval.Month, mEvery, Date.Now)
                            Case ScheduleInterval.Weekly
                                newdate = DateAdd(DateInterval.Day, 7 * mEvery, Date.Now)
                            Case ScheduleInterval.Yearly
                                newdate = DateAdd(DateInterval.Year, mEvery, Date.Now)
                        End Select
                        mStartDateTime = newdate
                    Else

                        ' Past the end time the timer is stopped and the reason is reported
                        ' through ScheduleError.
                        StopScheduler()
                        RaiseEvent ScheduleError("Schedule Stopped : " & mDescription & " - because the time for the schedule event has already happened.")
                    End If
                End If
            End If

        Catch ex As Exception
            RaiseEvent ScheduleError(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the interval's name as text; a value outside the listed cases leaves the result as
    ''' Nothing.
    ''' </summary>
    Public Function getIntervalByString(Interval As ScheduleInterval) As String
        Try
            Select Case Interval
                Case ScheduleInterval.Daily
                    getIntervalByString = "Daily"
                Case ScheduleInterval.Hourly
                    getIntervalByString = "Hourly"
                Case ScheduleInterval.Minutes
                    getIntervalByString = "Minutes"
                Case ScheduleInterval.Monthly
                    getIntervalByString = "Monthly"
                Case ScheduleInterval.RunOnce
                    getIntervalByString = "RunOnce"
                Case ScheduleInterval.Weekly
                    getIntervalByString = "Weekly"
                Case ScheduleInterval.Yearly
                    getIntervalByString = "Yearly"

            End Select
        Catch ex As Exception
            getIntervalByString = Nothing
        End Try

    End Function
End Class
