Imports System.Xml.Serialization

''' <summary>
''' One schedule: when it runs (start, end, interval, every), what it does (Action), the data the
''' action works on (ScheduleData) and its state. The server keeps these in schedules.xml.
''' </summary>
<Serializable()>
<XmlInclude(GetType(ReportData)), XmlInclude(GetType(ReportDataCollectionHeader)), XmlInclude(GetType(DiscoverySettings)), XmlInclude(GetType(MaintenanceModeSettings)), XmlInclude(GetType(RebootDeviceMaintenanceModeSettings)), XmlInclude(GetType(SchWindowsServicesBaselineSettings))>
Public Class ScheduleSettings
    Public ScheduleSettingsID As String
    Public Description As String
    Public Action As ScheduleActions
    ''' <summary>
    ''' First run. An EndDateTime of DateTime.MinValue means the schedule has no end.
    ''' </summary>
    Public StartdateTime As DateTime
    Public EndDateTime As DateTime
    Public LastDatetime As DateTime
    Public ScheduleDatetimeType As ScheduleDateTimeType
    Public Interval As ScheduleInterval
    Public Every As Long
    Public Months As New List(Of ScheduleMonth)
    Public Weekdays As New List(Of ScheduleWeekday)
    Public Day As Integer
    Public Hour As Integer
    Public Minute As Integer
    Public status As ScheduleStatus
    ''' <summary>
    ''' The objects the action works on; item 0 is the one the server reads, e.g. a ReportData for
    ''' an instant report.
    ''' </summary>
    Public ScheduleData As New ArrayList
End Class
