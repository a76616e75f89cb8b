Imports System.Threading
Imports PelbeVel
Imports Xunit

''' <summary>
''' Each test builds a due schedule through StartDueSchedule and stops it before asserting, so
''' nothing keeps firing after the test.
''' </summary>
Public Class SchedulerTests

    ''' <summary>
    ''' A schedule due this minute, as mdScheduler builds one: every 5 minutes (or as given) from an exact start.
    ''' The timer polls every 200 ms instead of every minute.
    ''' </summary>
    Private Function StartDueSchedule(ByVal Fired As List(Of ScheduleActions), Optional ByVal Interval As ScheduleInterval = ScheduleInterval.Minutes, Optional ByVal Every As Long = 5) As FGSchedule.Scheduler
        ' Keep clear of a minute boundary, since the due check compares whole minutes.
        If Date.Now.Second > 55 Then Thread.Sleep((61 - Date.Now.Second) * 1000)
        Dim Settings As New ScheduleSettings
        Settings.Description = "due"
        Settings.Action = ScheduleActions.ClearAllStatistics
        Settings.Every = Every
        Settings.Interval = Interval
        Settings.ScheduleDatetimeType = ScheduleDateTimeType.ByDateTime
        ' A start of Date.Now makes the schedule due in the current minute, which the guard above
        ' keeps from rolling over.
        Settings.StartdateTime = Date.Now
        Dim Schedule As New FGSchedule.Scheduler
        ' The list is locked because the event may be raised from the scheduler's timer rather
        ' than from the test thread.
        AddHandler Schedule.ScheduleEvent, Sub(id As String, Datenow As DateTime, LastDate As DateTime, Description As String, Action As ScheduleActions)
                                               SyncLock Fired
                                                   Fired.Add(Action)
                                               End SyncLock
                                           End Sub
        Schedule.AddSchedule(Settings)
        Assert.Equal(StartScheduleStatus.Started, Schedule.StartScheduler())
        ' The interval is shortened only after StartScheduler has returned Started.
        Schedule.SchTimer.Interval = 200
        Return Schedule
    End Function

    <Fact>
    Public Sub DueScheduleFiresItsActionOnce()
        Dim Fired As New List(Of ScheduleActions)
        Dim Schedule As FGSchedule.Scheduler = StartDueSchedule(Fired)
        ' One second allows about five 200 ms polls. Only one entry is expected, because firing
        ' moves StartdateTime 5 minutes ahead, out of the current minute.
        Thread.Sleep(1000)
        Schedule.StopScheduler()

        Assert.Equal(New ScheduleActions() {ScheduleActions.ClearAllStatistics}, Fired.ToArray)
        ' The next run moves on by Every minutes.
        Assert.True(Schedule.Settings.StartdateTime > Date.Now)
    End Sub

    <Fact>
    Public Sub StoppedScheduleDoesNotFire()
        Dim Fired As New List(Of ScheduleActions)
        Dim Schedule As FGSchedule.Scheduler = StartDueSchedule(Fired)
        ' The scheduler is stopped straight after starting. The 500 ms wait would span two polls
        ' had it kept running.
        Assert.Equal(StopScheduleStatus.Stopped, Schedule.StopScheduler())
        Thread.Sleep(500)

        Assert.Empty(Fired)
        Assert.Equal(ScheduleStatus.Stopped, Schedule.Settings.status)
    End Sub

    <Fact>
    Public Sub WeeklyScheduleEveryTwoWeeksMovesOnByTwoWeeks()
        Dim Fired As New List(Of ScheduleActions)
        Dim Schedule As FGSchedule.Scheduler = StartDueSchedule(Fired, ScheduleInterval.Weekly, 2)
        Dim Start As DateTime = Schedule.Settings.StartdateTime
        Thread.Sleep(1000)
        Schedule.StopScheduler()

        Assert.Single(Fired)
        ' Every=2 with Weekly gives Start plus 14 days. The exact equality shows the step is added
        ' to the stored start, not to the moment of firing.
        Assert.Equal(Start.AddDays(14), Schedule.Settings.StartdateTime)
    End Sub
End Class
