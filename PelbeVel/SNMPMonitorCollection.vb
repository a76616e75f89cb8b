''' <summary>
''' The monitors loaded for one device, found by their MonitorID.
''' </summary>
<Serializable()> Public Class SNMPMonitorCollection
    Inherits List(Of SNMPMonitorConfiguration)

    ''' <summary>
    ''' Returns the index of the monitor with this ID, or -1.
    ''' </summary>
    Public Shadows Function Find(ByVal MonitorID As Long) As Integer
        Return FindIndex(Function(m) m IsNot Nothing AndAlso m.MonitorID = MonitorID)
    End Function

    ''' <summary>
    ''' Replaces the loaded monitor that has the same MonitorID; nothing happens when none has.
    ''' </summary>
    Public Sub Save(ByVal Monitor As SNMPMonitorConfiguration)
        Dim Index As Integer = Find(Monitor.MonitorID)
        If Index <> -1 Then Me(Index) = Monitor
    End Sub
End Class
