''' <summary>
''' Small holders for log handling: event log sizes, message counts, event actions with filters,
''' denied connection details and per-device syslog statistics.
''' </summary>
<Serializable()> Public Class WindowsEventlogInfo
    Public LogName As String
    Public NumberOfRecords As Long
End Class

<Serializable()> Public Class LogMessageClass
    Public mLogMessage As String
    Public mCount As Long
End Class

Public Class EventActionClass
    Public mEventLogMessage As String
    Public mEventAction As Object
    ''' <summary>
    ''' This is a Visual Basic Collection, so it is 1-based and accepts items of any type.
    ''' </summary>
    Public mEventFilter As Collection
End Class

Public Class DenySourceClass
    Public sourceip As String
    Public sourceport As String
    Public destip As String
    Public destport As String
    Public prototype As String
    Public Ack As String
    Public denycount As String
End Class

Public Class EventFilter
    Public FilterName As String
    Public FilterData As Object
End Class

<Serializable()> Public Class DeviceStatisticsClass
    Public mtotalSyslogCounts As Long
    Public mLastEvent As Date
    ''' <summary>
    ''' Declared with an upper bound of 13, it has 14 elements indexed 0 to 13, the same size as the
    ''' array below.
    ''' </summary>
    Public SyslogEventsBySeverity(13) As Long
    Public CollectedSyslogEventBySeverity(13) As Long
End Class
