''' <summary>
''' A dashboard object whose chart the server keeps cached: which report (ChartToken), for which
''' device, interface or device groups, over which time range and how often it is refreshed.
''' </summary>
<Serializable()> Public Class ChartCacheConf
    Public ChartCacheID As String
    Public ChartToken As String
    Public ChartGroup As String
    Public Style As DashboardObjectStyle
    Public PredefinedTimerange As PredefinedReportTime
    Public UpdateTimeRange As DashboardReportQueryInterval
    Public deviceip As String
    Public SNMPInterfaceNr As Integer
    Public SNMPInterfaceType As SNMP_InterfaceType
    Public DeviceGroups As List(Of DeviceGroupData)
    ''' <summary>
    ''' Time of the last query in UTC seconds, or the last query's elapsed ms once a result came
    ''' back.
    ''' </summary>
    Public LastQueryTime As Long
End Class
