''' <summary>
''' One report definition with its query and, after a run, its result. The SQL holds
''' placeholders such as &lt;VIEWSQLFROMTIME&gt; that the server fills from the fields below.
''' </summary>
<Serializable()> Public Class ReportData
    ''' <summary>
    ''' The name of the report definition, e.g. DEVICE_AVAILABILITY; collections find reports by it.
    ''' </summary>
    Public ReportToken As String
    Public ReportGuid As String
    Public ReportDescription As String
    Public ChartTitle As String

    Public SQLQuery As String
    ''' <summary>
    ''' The query as it was before the first run replaced its placeholders.
    ''' </summary>
    Public SQLQueryBackup As String
    Public SQLCountQuery As String
    Public SQLCreateQuery As String
    Public SQLPage As Integer
    Public SQLPageSize As Integer
    ''' <summary>
    ''' Time window in UTC seconds, as ReportTime.TimeFrom and TimeTo.
    ''' </summary>
    Public SQLFromTime As Long
    Public SQLToTime As Long
    Public FromDateTime As String
    Public ToDateTime As String
    Public PredefinedTime As PredefinedReportTime

    Public DeviceSelection As String
    Public DeviceArray As New ArrayList
    Public DeviceGroups As New ArrayList
    Public MonitorLists As New ArrayList
    Public SNMPDevice As New ArrayList
    Public SNMPInterface As Integer
    Public InterfaceType As SNMP_InterfaceType
    Public InternalIPnetRanges As New List(Of ReportInternIPData)

    Public Data As DataSetData
    ''' <summary>
    ''' The server's database type, set before the report is rendered.
    ''' </summary>
    Public DatabaseType As DatabaseType

    Public EnableChart As Boolean
    Public EnableTable As Boolean
    Public EnableMailReport As Boolean
    Public MailRecepienst As New ArrayList
    Public AttachDataFile As Boolean
    Public ScheduleReport As Boolean
End Class
