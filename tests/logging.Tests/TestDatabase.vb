Imports System.Diagnostics
Imports System.IO
Imports System.Threading

''' <summary>
''' The MariaDB database that .ci/run creates from logging/schema/mariadb.sql, and the
''' performance-counter category the server creates at start (mdDefaults.CreatePerformanceCounterCategories).
''' </summary>
Public Module TestDatabase
    Public Const DbUser As String = "logging"
    Public Const DbPassword As String = "logging"
    Public Const DbHost As String = "127.0.0.1"
    Public Const DbName As String = "logging"

    ''' <summary>
    ''' The category is created once per machine with both queue counters; creating it normally
    ''' needs administrator rights, and the early Return keeps repeated calls from failing.
    ''' </summary>
    Public Sub EnsureCounterCategory()
        If PerformanceCounterCategory.Exists("Evtelin Security Server") Then Return
        Dim Counters As New CounterCreationDataCollection
        Counters.Add(New CounterCreationData("Database Queue Count", "Total Messages in Database Queue", PerformanceCounterType.NumberOfItems64))
        Counters.Add(New CounterCreationData("Log file Queue Count", "Total Messages in Log file Queue", PerformanceCounterType.NumberOfItems64))
        PerformanceCounterCategory.Create("Evtelin Security Server", "Evtelin Performance Counters", PerformanceCounterCategoryType.SingleInstance, Counters)
        ' Shared counter state is released so counters opened after this call see the new
        ' category.
        PerformanceCounter.CloseSharedResources()
    End Sub

    ''' <summary>
    ''' The Password parameter lets a test open a database with wrong credentials while all other
    ''' settings stay the same.
    ''' </summary>
    Public Function NewLogDB(Optional Password As String = DbPassword) As logging.LogDB
        EnsureCounterCategory()
        Dim Db As New logging.LogDB(200)
        Db.InitDB(DbUser, Password, DbHost, DbName, DatabaseType.MYSQL, "test")
        Return Db
    End Function

    ''' <summary>
    ''' Polls Check every 250 ms until it passes or the deadline is reached, then checks once more
    ''' so a condition that turns true during the last sleep still counts; it returns False instead
    ''' of throwing, leaving the failure to the caller's Assert. With Seconds = 10 that is about 40
    ''' checks plus the last one.
    ''' </summary>
    Public Function WaitFor(Check As Func(Of Boolean), Seconds As Integer) As Boolean
        Dim Until As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do
            If Check() Then Return True
            Thread.Sleep(250)
        Loop While DateTime.Now < Until
        Return Check()
    End Function

    Public Function NewFolder() As String
        ' The "N" format gives 32 hex digits without dashes, so each call gets a new, separate
        ' folder under the temp path; folders are not deleted afterwards.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "loggingtests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    Public Function NewEventAlert(Device As String) As DbQueueData
        ' Seconds since the Unix epoch in UTC, truncated to whole seconds; the same value fills
        ' all four time fields so the event and alert agree.
        Dim Now As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)
        Dim Data As New DbQueueData
        Data.CreateEvent = True
        Data.CreateAlert = True
        ' New GUIDs on each call keep alerts from repeated calls from sharing an ID.
        Data.AlertID = Guid.NewGuid.ToString
        Data.EventID = Guid.NewGuid.ToString
        Data.Device = Device
        Data.DeviceType = "6"
        Data.EventTag = "%ASA-4-106023"
        Data.EventMessage = "Deny tcp src outside:10.9.9.9/1234 dst inside:10.1.1.1/22"
        Data.Alerdescription = "test alert"
        Data.Severity = 4
        Data.Facility = 20
        Data.EventCount = 1
        Data.AlertSeverity = 4
        Data.AlertResolution = 0
        Data.UTCTime = Now
        Data.AlertTimeCreatedUtcTime = Now
        Data.TimeFirstEventUtcTime = Now
        Data.TimeLastEventUtcTime = Now
        Return Data
    End Function
End Module
