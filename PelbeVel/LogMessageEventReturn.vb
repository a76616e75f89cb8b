''' <summary>
''' The decision mLogMessageEventAction.CheckEvent returns for one occurrence; the server adds
''' the device and time before it notifies.
''' </summary>
<Serializable()> Public Class LogMessageEventReturn
    Public Status As Boolean
    ''' <summary>
    ''' True when the occurrence writes no event: too few occurrences yet, or collapsed.
    ''' </summary>
    Public FilterEventStatus As Boolean
    ''' <summary>
    ''' CreateEvent: the occurrence writes an event; CreateEventAlertMapping: that event belongs to the
    ''' current alert.
    ''' </summary>
    Public CreateEvent As Boolean
    Public CreateEventAlertMapping As Boolean
    Public CreateAlert As Boolean
    Public HasAlertID As Boolean
    Public AlertID As String
    Public AlertCounts As Long
    Public EventCount As Long
    Public EventDescription As String
    Public EventText As String
    Public TimeFirstAlert As DateTime
    Public TimeFirstEvent As DateTime
    Public TimeLastEvent As DateTime
    Public UTCTime As Long
    Public DeviceIPAddress As String
    Public DeviceName As String
End Class
