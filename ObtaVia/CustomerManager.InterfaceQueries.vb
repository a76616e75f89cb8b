' Implements the SNMP interface and monitor queries of ISyslogServerManager for CustomerManager,
' returning typed lists, raw DataSetData or counts. Data comes from two places: SNMPInterfaces
' answers the per-device interface queries, and mdDefaults.ServerDBlog answers the alias, status,
' collect-stats and monitor queries. Device strings pass through INET_ATON before the ServerDBlog
' device lookups. The list builders map DataTable columns by position into
' SNMP_Interface_with_stats or SNMP_Interface_status objects, using empty strings for null text
' columns. The count methods call those builders, return the list length and turn any failure into
' 0.
Imports PelbeVel
Imports NSMSTeams
Imports NSslackClient

Partial Friend Class CustomerManager
    Inherits MarshalByRefObject
    Implements ISyslogServerManager

#Region "SNMP MONITOR"

#Region "Interface"
    ''' <summary>
    ''' Returns all Interfaces of a Device with stats
    ''' </summary>
    Public Function SNMPGetAllInterfacesByDeviceAsListWithStats(Device As String) As List(Of SNMP_Interface_with_stats) Implements ISyslogServerManager.SNMPGetAllInterfacesByDeviceAsListWithStats
        ' The list is created before the query, so a result with no rows, or a missing
        ' DataSetData, returns an empty list and not Nothing.
        Dim List As List(Of SNMP_Interface_with_stats) = New List(Of SNMP_Interface_with_stats)
        Dim ds As DataSetData
        Dim dsdata As DataSet
        Try
            ' This is the same SNMPInterfaces query that SNMPGetAllInterfacesWithStats returns
            ' raw, so both methods see the same columns.
            ds = SNMPInterfaces.SNMPGetAllInterfacesWithStatsByDatasetData(Device)
            If Not IsNothing(ds) Then
                If Not IsNothing(ds.Data) Then
                    dsdata = ds.Data
                    ' Only the first table is read, and each column is taken by position. This
                    ' mapping must therefore follow the query's column order, or a value lands in
                    ' the wrong field or fails its cast.
                    For Each row As DataRow In dsdata.Tables(0).Rows()
                        Dim iface As New SNMP_Interface_with_stats
                        With iface
                            ' IsDBNull is checked before each conversion because CInt and CLng
                            ' raise an error on DBNull. A null numeric column leaves the field at
                            ' the value the new object already holds.
                            If Not IsDBNull(row(0)) Then .IfIndex = CInt(row(0))
                            If Not IsDBNull(row(1)) Then .IfDescr = row(1).ToString Else .IfDescr = ""
                            If Not IsDBNull(row(2)) Then .NodeIfName = row(2).ToString Else .NodeIfName = ""
                            If Not IsDBNull(row(3)) Then .NodeIfAlias = row(3).ToString Else .NodeIfAlias = ""
                            If Not IsDBNull(row(5)) Then .IfType = CInt(row(5))
                            If Not IsDBNull(row(6)) Then .IfMTU = CInt(row(6))
                            If Not IsDBNull(row(7)) Then .IfSpeed = CLng(row(7))
                            If Not IsDBNull(row(8)) Then .IfPhysAddress = row(8).ToString Else .IfPhysAddress = ""
                            If Not IsDBNull(row(9)) Then .IfAdminStatus = CInt(row(9))
                            If Not IsDBNull(row(10)) Then .IfOperStatus = CInt(row(10))
                            If Not IsDBNull(row(11)) Then .IfLastChange = row(11).ToString Else .IfLastChange = ""
                            If Not IsDBNull(row(12)) Then .Severity = CInt(row(12))
                            If Not IsDBNull(row(13)) Then .StatusText = row(13).ToString Else .StatusText = ""
                            ' The column's number is cast straight to the enum, so a value with no
                            ' matching member is kept as an unnamed enum value and is not
                            ' rejected.
                            If Not IsDBNull(row(14)) Then .InterfaceType = CType(row(14), SNMP_InterfaceType)
                            ' A stored integer becomes a Boolean. 0 gives False, and any other
                            ' value, for example 1 or -1, gives True.
                            If Not IsDBNull(row(15)) Then .CollectStats = CInt(row(15)) <> 0
                            ' Unlike the other numeric fields, the two bit-rate fields are set to
                            ' 0 explicitly when their column is null.
                            If Not IsDBNull(row(16)) Then .ifInbps = CLng(row(16)) Else .ifInbps = 0
                            If Not IsDBNull(row(17)) Then .ifOutbps = CLng(row(17)) Else .ifOutbps = 0
                        End With
                        List.Add(iface)
                    Next
                End If
            End If
            Return List
        Catch ex As Exception
            ' A bad value in any row raises the error to the caller instead of returning the rows
            ' read so far.
            Throw
        Finally
            ' Clearing the locals in Finally does not touch the list already handed to Return.
            dsdata = Nothing
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rows are not mapped here: the raw data goes to the converter on ServerDBlog. CollectStats
    ''' defaults to -1 and is passed to the query unchanged.
    ''' </summary>
    Public Function SNMPGetAllInterfacesByAliasAsList(AliasName As String, Optional CollectStats As Tristates = -1) As List(Of SNMP_Interface_status) Implements ISyslogServerManager.SNMPGetAllInterfacesByAliasAsList
        Dim List As List(Of SNMP_Interface_status) = New List(Of SNMP_Interface_status)
        Dim ds As DataSetData
        Dim dsdata As DataSet
        Try
            ds = mdDefaults.ServerDBlog.SNMPgetAllInterfacesByAlias(AliasName, CollectStats)
            ' If the query returns Nothing, reading ds.Data raises an error. The Catch then
            ' returns the empty list created above.
            List = mdDefaults.ServerDBlog.SNMPConvertDatasetDataToSNMP_Interface_Status_List(ds.Data)
            Return List
        Catch ex As Exception
            ' Every failure here, including a conversion error, returns the empty list, so a
            ' caller cannot tell an error from a query with no matches.
            Return List
        Finally
            dsdata = Nothing
            ds = Nothing
        End Try
    End Function

    Public Function SNMPGetAllInterfacesByStatusAsList(AdminStatus As Interface_AdminStatus, OperStatus As Interface_OperStatus) As List(Of SNMP_Interface_status) Implements ISyslogServerManager.SNMPGetAllInterfacesByStatusAsList
        Dim List As List(Of SNMP_Interface_status) = New List(Of SNMP_Interface_status)
        Dim ds As DataSetData
        Dim dsdata As DataSet
        Try
            ' The two status enums are passed as they are, and ServerDBlog filters on both.
            ds = mdDefaults.ServerDBlog.SNMPgetAllInterfacesByStatus(AdminStatus, OperStatus)
            If Not IsNothing(ds) Then
                If Not IsNothing(ds.Data) Then
                    ' The empty list is replaced only when both the wrapper and its Data are
                    ' present.
                    List = mdDefaults.ServerDBlog.SNMPConvertDatasetDataToSNMP_Interface_Status_List(ds.Data)
                End If
            Else
            End If
            Return List
        Catch ex As Exception
            Return List
        Finally
            dsdata = Nothing
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Status rows begin with Device_Id and Device, so every interface column sits one place
    ''' further right than in the with-stats method. For example, IfIndex is column 5 here and
    ''' column 0 there.
    ''' </summary>
    Public Function SNMPGetAllInterfacesMonitoredByStatusAsList(AdminStatus As Interface_AdminStatus, OperStatus As Interface_OperStatus) As List(Of SNMP_Interface_status) Implements ISyslogServerManager.SNMPGetAllInterfacesMonitoredByStatusAsList
        Dim List As List(Of SNMP_Interface_status) = New List(Of SNMP_Interface_status)
        Dim ds As DataSetData
        Dim dsdata As DataSet
        Try
            ds = mdDefaults.ServerDBlog.SNMPgetAllInterfacesMonitoredByStatus(AdminStatus, OperStatus)
            If Not IsNothing(ds) Then
                If Not IsNothing(ds.Data) Then
                    dsdata = ds.Data
                    For Each row As DataRow In dsdata.Tables(0).Rows()
                        Dim iface As New SNMP_Interface_status
                        With iface
                            If Not IsDBNull(row(0)) Then .Device_Id = row(0).ToString
                            ' Device is held as a Long converted from column 1. Device_Id, in
                            ' column 0, stays text.
                            If Not IsDBNull(row(1)) Then .Device = CLng(row(1))
                            If Not IsDBNull(row(2)) Then .IfDescr = row(2).ToString Else .IfDescr = ""
                            If Not IsDBNull(row(3)) Then .NodeIfName = row(3).ToString Else .NodeIfName = ""
                            If Not IsDBNull(row(4)) Then .NodeIfAlias = row(4).ToString Else .NodeIfAlias = ""
                            If Not IsDBNull(row(5)) Then .IfIndex = CInt(row(5))
                            If Not IsDBNull(row(6)) Then .IfType = CInt(row(6))
                            If Not IsDBNull(row(7)) Then .IfMTU = CInt(row(7))
                            If Not IsDBNull(row(8)) Then .IfSpeed = CLng(row(8))
                            If Not IsDBNull(row(9)) Then .IfPhysAddress = row(9).ToString Else .IfPhysAddress = ""
                            If Not IsDBNull(row(10)) Then .IfAdminStatus = CInt(row(10))
                            If Not IsDBNull(row(11)) Then .IfOperStatus = CInt(row(11))
                            If Not IsDBNull(row(12)) Then .IfLastChange = row(12).ToString Else .IfLastChange = ""
                            If Not IsDBNull(row(13)) Then .Severity = CInt(row(13))
                            If Not IsDBNull(row(14)) Then .StatusText = row(14).ToString Else .StatusText = ""
                            If Not IsDBNull(row(15)) Then .InterfaceType = CType(row(15), SNMP_InterfaceType)
                            If Not IsDBNull(row(16)) Then .CollectStats = CInt(row(16)) <> 0
                        End With
                        List.Add(iface)
                    Next
                End If
            End If
            Return List
        Catch ex As Exception
            ' Errors are raised to the caller, unlike the alias and status lists. The
            ' operational-count methods depend on their own Catch for this case.
            Throw
        Finally
            dsdata = Nothing
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The row mapping matches the monitored-by-status method, plus columns 17 and 18 for the bit
    ''' rates. The count methods pass 1 to get monitored interfaces and 0 to get unmonitored ones.
    ''' </summary>
    Public Function SNMPGetAllInterfacesMonitoredByCollectStatsAsList(CollectStats As Integer) As List(Of SNMP_Interface_status) Implements ISyslogServerManager.SNMPGetAllInterfacesMonitoredByCollectStatsAsList
        Dim List As List(Of SNMP_Interface_status) = New List(Of SNMP_Interface_status)
        Dim ds As DataSetData
        Dim dsdata As DataSet
        Try
            ds = mdDefaults.ServerDBlog.SNMPgetAllInterfacesMonitoredByCollectStats(CollectStats)
            If Not IsNothing(ds) Then
                If Not IsNothing(ds.Data) Then
                    dsdata = ds.Data
                    For Each row As DataRow In dsdata.Tables(0).Rows()
                        Dim iface As New SNMP_Interface_status
                        With iface
                            If Not IsDBNull(row(0)) Then .Device_Id = row(0).ToString
                            If Not IsDBNull(row(1)) Then .Device = CLng(row(1))
                            If Not IsDBNull(row(2)) Then .IfDescr = row(2).ToString Else .IfDescr = ""
                            If Not IsDBNull(row(3)) Then .NodeIfName = row(3).ToString Else .NodeIfName = ""
                            If Not IsDBNull(row(4)) Then .NodeIfAlias = row(4).ToString Else .NodeIfAlias = ""
                            If Not IsDBNull(row(5)) Then .IfIndex = CInt(row(5))
                            If Not IsDBNull(row(6)) Then .IfType = CInt(row(6))
                            If Not IsDBNull(row(7)) Then .IfMTU = CInt(row(7))
                            If Not IsDBNull(row(8)) Then .IfSpeed = CLng(row(8))
                            If Not IsDBNull(row(9)) Then .IfPhysAddress = row(9).ToString Else .IfPhysAddress = ""
                            If Not IsDBNull(row(10)) Then .IfAdminStatus = CInt(row(10))
                            If Not IsDBNull(row(11)) Then .IfOperStatus = CInt(row(11))
                            If Not IsDBNull(row(12)) Then .IfLastChange = row(12).ToString Else .IfLastChange = ""
                            If Not IsDBNull(row(13)) Then .Severity = CInt(row(13))
                            If Not IsDBNull(row(14)) Then .StatusText = row(14).ToString Else .StatusText = ""
                            If Not IsDBNull(row(15)) Then .InterfaceType = CType(row(15), SNMP_InterfaceType)
                            If Not IsDBNull(row(16)) Then .CollectStats = CInt(row(16)) <> 0
                            ' A null bit-rate column leaves the field untouched here. The
                            ' with-stats method sets it to 0 instead.
                            If Not IsDBNull(row(17)) Then .ifInbps = CLng(row(17))
                            If Not IsDBNull(row(18)) Then .ifOutbps = CLng(row(18))
                        End With
                        List.Add(iface)
                    Next
                End If
            End If
            Return List
        Catch ex As Exception
            ' As in the status variant, the error is raised, and the monitored and not-monitored
            ' counts catch it.
            Throw
        Finally
            dsdata = Nothing
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Failures return Nothing here, while the list methods return an empty list or raise the
    ''' error. Callers must handle each.
    ''' </summary>
    Public Function SNMPGetAllInterfaces(device As String) As DataSetData Implements ISyslogServerManager.SNMPGetAllInterfaces
        Try
            ' Returns the DataSetData from SNMPInterfaces unchanged. Conversion to a list is left
            ' to the caller.
            Return SNMPInterfaces.SNMPGetAllInterfacesByDatasetData(device)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives the same raw data that SNMPGetAllInterfacesByDeviceAsListWithStats converts into
    ''' SNMP_Interface_with_stats objects.
    ''' </summary>
    Public Function SNMPGetAllInterfacesWithStats(device As String) As DataSetData Implements ISyslogServerManager.SNMPGetAllInterfacesWithStats
        Try
            Return SNMPInterfaces.SNMPGetAllInterfacesWithStatsByDatasetData(device)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function SNMPGetAllInterfaces_StatusByDeviceAsList(device As String) As List(Of SNMP_Interface_status) Implements ISyslogServerManager.SNMPGetAllInterfaces_StatusByDeviceAsList
        Try
            ' The list comes already built from SNMPInterfaces. An error gives Nothing, not an
            ' empty list.
            Return SNMPInterfaces.getAllSNMPInterfaces_StatusByList(device)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function SNMPGetCountAllOperationalInterfacesDown() As Long Implements ISyslogServerManager.SNMPGetCountAllOperationalInterfacesDown
        Try
            ' Selects monitored interfaces that are administratively UP but operationally DOWN.
            ' For example, three such rows give a count of 3.
            Dim list As List(Of SNMP_Interface_status) = SNMPGetAllInterfacesMonitoredByStatusAsList(Interface_AdminStatus.UP, Interface_OperStatus.DOWN)
            ' The helper raises an error on failure, which the Catch below turns into 0. A failed
            ' query therefore shows as a count of 0, not an error.
            If Not IsNothing(list) Then
                ' LongCount is used so the count matches the Long return type.
                Return list.LongCount
            Else
                ' The helper never returns Nothing, because it starts from an empty list. This
                ' branch only guards the call.
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function SNMPGetCountAllOperationalInterfacesUp() As Long Implements ISyslogServerManager.SNMPGetCountAllOperationalInterfacesUp
        Try
            ' The same query with operational status UP. Its count plus the DOWN count covers only
            ' interfaces that are administratively UP.
            Dim list As List(Of SNMP_Interface_status) = SNMPGetAllInterfacesMonitoredByStatusAsList(Interface_AdminStatus.UP, Interface_OperStatus.UP)
            If Not IsNothing(list) Then
                Return list.LongCount
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function SNMPGetCountAllOperationalInterfaces() As Long Implements ISyslogServerManager.SNMPGetCountAllOperationalInterfaces
        Try

        Catch ex As Exception

        End Try
    End Function

    Public Function SNMPGetCountAllInterfacesMonitored() As Long Implements ISyslogServerManager.SNMPGetCountAllInterfacesMonitored
        Try
            ' Passing 1 counts the rows the query treats as collecting stats. A failure is
            ' reported as 0, like the other counts.
            Dim list As List(Of SNMP_Interface_status) = SNMPGetAllInterfacesMonitoredByCollectStatsAsList(1)
            If Not IsNothing(list) Then
                Return list.LongCount
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function SNMPGetCountAllInterfacesNotMonitored() As Long Implements ISyslogServerManager.SNMPGetCountAllInterfacesNotMonitored
        Try
            ' Passing 0 counts the rows whose collect-stats flag is off. If both counts fail, each
            ' shows 0.
            Dim list As List(Of SNMP_Interface_status) = SNMPGetAllInterfacesMonitoredByCollectStatsAsList(0)
            If Not IsNothing(list) Then
                Return list.LongCount
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Function SNMPGetInterfaceByDevice(device As String, InterfaceId As Integer, InterfaceType As SNMP_InterfaceType) As SNMP_Interface Implements ISyslogServerManager.SNMPGetInterfaceByDevice
        Try
            ' Before the lookup, the device string goes through INET_ATON, so ServerDBlog gets the
            ' converted value and not the raw text. Any failure gives Nothing.
            Return mdDefaults.ServerDBlog.SNMPgetInterfaceByDevice(INET_ATON(device), InterfaceId, InterfaceType)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

    Public Function getMonitorStatus(device As String, monitorid As Integer) As SNMPMonitorConfiguration Implements ISyslogServerManager.getMonitorStatus
        Try
            ' The device is converted with INET_ATON, as in the interface lookup, and the monitor
            ' is chosen by monitorid. Errors give Nothing.
            Return mdDefaults.ServerDBlog.SNMPgetMonitorByDevice(INET_ATON(device), monitorid)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function setMonitorActive(Device As String, monitorid As Integer, Active As Boolean) As Boolean Implements ISyslogServerManager.setMonitorActive
        Try
            ' mHostObject is indexed with the raw device string, which is not converted. An error
            ' from that lookup or from setmonitoractive returns False, the same result as a
            ' refused change.
            Return mHostObject(Device).setmonitoractive(monitorid, Active)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Get all SNMP Monitors 
    ''' </summary>
    Public Function SNMPGetAllMonitors(device As String) As DataSetData Implements ISyslogServerManager.SNMPGetAllMonitors
        Try
            Dim returnds As New DataSetData
            ' The object created on the line above is replaced right away by the query result.
            returnds = mdDefaults.ServerDBlog.SNMPgetAllMonitorsByDevice(INET_ATON(device))

            ' A query that returns Nothing gives the caller Nothing, the same result as a raised
            ' error.
            If Not IsNothing(returnds) Then
                Return returnds
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function SNMPgetMonitorCountsForStatus(Status As MonitorStatus) As Integer Implements ISyslogServerManager.SNMPgetMonitorCountsForStatus
        Try
            ' The count comes straight from ServerDBlog for the given status. Any error is
            ' reported as 0, so a count of 0 can also mean a failure.
            Return mdDefaults.ServerDBlog.SNMPgetMonitorCountsForStatus(Status)
        Catch ex As Exception
            Return 0
        End Try
    End Function



#End Region

End Class
