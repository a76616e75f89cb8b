' Reads monitor definitions from the snmpmonitors table on either SQL Server or MySQL, chosen by
' mDBDatabaseType. Each database has its own branch, which opens its own connection, fills a
' DataSet through a data adapter and disposes everything through Using blocks. The list query
' builds a where clause from monitor type values and turns each row into a
' SNMPMonitorConfiguration through SNMPMonitorConfigurationFromRow, which depends on the select's
' column order. The other two queries return the raw DataSet wrapped in a DataSetData. Read errors
' are reported through the LogDBError event instead of being thrown, and the method then returns
' either Nothing or a DataSetData, depending on the method and the database.
Imports PelbeVel
Imports fglogging
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

#Region "Select"
    ''' <summary>
    ''' Reads monitors into a typed list, one entry per row. A Nothing filter returns every monitor.
    ''' A failed read returns Nothing, so callers must check for Nothing as well as for an empty
    ''' list.
    ''' </summary>
    Public Function SNMPgetAllMonitorsByMonitorTypeAsList(MonTypes As List(Of MonitorType)) As List(Of SNMPMonitorConfiguration)
        Dim SQLString As String
        Dim oDS As New DataSet
        Dim oDSD As New DataSetData
        Dim mResult As New List(Of SNMPMonitorConfiguration)
        Dim mFilter As String = ""

        Try
            ' Nothing means no where clause is added, so all rows in snmpmonitors are read. An
            ' empty list matches no row.
            If Not IsNothing(MonTypes) Then
                ' Starting from a clause that is always false keeps a list that is not Nothing but
                ' empty from falling through to an unfiltered read. The clause is replaced only
                ' when at least one type is given.
                mFilter = " where 1 = 0"
                If MonTypes.Count > 0 Then
                    Dim mTypeValues As New List(Of String)
                    For Each monType As MonitorType In MonTypes
                        ' CInt takes the enum's underlying integer, so only numbers reach the SQL
                        ' text; for example, two types with values 1 and 3 give the strings "1"
                        ' and "3".
                        mTypeValues.Add(CInt(monType).ToString)
                    Next
                    ' With the example above this yields " where monitortype in (1,3)"; a type
                    ' passed twice is repeated in the list, which IN treats as one match.
                    mFilter = " where monitortype in (" & String.Join(",", mTypeValues.ToArray) & ")"
                End If
            Else
                mFilter = ""
            End If
            ' If mDBDatabaseType is neither MSSQL nor MYSQL, both branches are skipped and
            ' execution reaches the final Return Nothing, the same result a caller sees for a
            ' failed read.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' SNMPMonitorConfigurationFromRow reads columns by position (0 to 27), so this select list and
                ' the row.Item indexes must change together. Inserting a column here shifts every
                ' later index. NOLOCK reads without shared locks, so rows from uncommitted
                ' transactions can appear.
                SQLString = "Select id as 'Id', device as 'Device', oid as 'OID', description as 'Description', interval as 'Interval', active as 'Active', legend as 'Legend', datatype as 'Datatype', enablethreshold as 'Enable Threshold', thresholdvalue as 'Threshold Value', thresholdchecktype as 'Threshold Check Type', thresholdalarmcount as 'Threshold Alarmcount', enableclearthreshold as 'Enable Clear Threshold', clearthresholdvalue as 'Clear Threshold Value', alertseveritylevel as 'Alert Severity Level', Statusseverity, Statustext, lastvalue, lasttextvalue,monitortype, monitoragent, thresholdstrvalue, clearthresholdstrvalue, ValueScale, ValueScaleType, wql, enablenotification, notificationlistid from snmpmonitors with (NOLOCK) " & mFilter
                Try
                    ' Each Using disposes its object even when Fill or the row mapping throws, so
                    ' the connection is closed before the Catch below raises LogDBError.
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New SqlCommand(SQLString, connection)
                            Using adapter As New SqlDataAdapter
                                adapter.SelectCommand = command
                                adapter.Fill(oDS)
                                If Not IsNothing(oDS.Tables(0).Rows.Count) Then
                                    ' Rows are mapped in the order the table returns them; if any
                                    ' single row fails conversion in
                                    ' SNMPMonitorConfigurationFromRow, the exception abandons the
                                    ' whole list and the caller gets Nothing rather than the rows
                                    ' read so far.
                                    For Each row As DataRow In oDS.Tables(0).Rows
                                        mResult.Add(SNMPMonitorConfigurationFromRow(row))
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    ' An empty table, or a filter that matches nothing, returns an empty list here
                    ' rather than Nothing.
                    Return mResult
                Catch ex As Exception
                    ' The SQL Server branch logs the full exception text plus the statement, while
                    ' the MySQL branch logs only the message; both use the
                    ' SNMPgetAllMonitorsAsList tag rather than this method's name.
                    RaiseEvent LogDBError("SNMPgetAllMonitorsAsList : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    Return Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same columns in the same order as the SQL Server select, so the shared row
                ' mapper works for both databases. interval is quoted with backticks because it is
                ' a reserved word in MySQL, and MySQL takes no NOLOCK hint.
                SQLString = "Select id as 'Id', device as 'Device', oid as 'OID', description as 'Description', `interval` as 'Interval', active as 'Active', legend as 'Legend', datatype as 'Datatype', enablethreshold as 'Enable Threshold', thresholdvalue as 'Threshold Value', thresholdchecktype as 'Threshold Check Type', thresholdalarmcount as 'Threshold Alarmcount', enableclearthreshold as 'Enable Clear Threshold', clearthresholdvalue as 'Clear Threshold Value', alertseveritylevel as 'Alert Severity Level', Statusseverity, Statustext, lastvalue, lasttextvalue,monitortype, monitoragent, thresholdstrvalue, clearthresholdstrvalue, ValueScale, ValueScaleType, wql, enablenotification, notificationlistid from snmpmonitors " & mFilter
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(SQLString, connection)
                            Using adapter As New MySqlDataAdapter
                                adapter.SelectCommand = command
                                adapter.Fill(oDS)
                                If Not IsNothing(oDS.Tables(0).Rows.Count) Then
                                    oDSD.Data = oDS
                                    oDSD.Status = True
                                    oDSD.StatusText = "Data Retrieved"
                                    For Each row As DataRow In oDS.Tables(0).Rows
                                        mResult.Add(SNMPMonitorConfigurationFromRow(row))
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return mResult
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsAsList", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Reached only when the database type matches neither branch.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetAllMonitorsAsList", ex.ToString)
            Return Nothing
        Finally
            ' Clearing these locals does not touch mResult, and a value already handed to Return
            ' is unaffected.
            oDSD = Nothing
            oDS = Nothing
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    '''  Returns all snmpmonitors in a dataset for a device
    ''' </summary>
    ''' <returns> DataSetData </returns>
    Public Function SNMPgetAllMonitorsByDeviceMinimum(ByVal Device As Long) As DataSetData
        ' Returns a DataSetData wrapping the DataSet for one device instead of mapped objects. The
        ' selected columns differ by database, so callers that read by column name must allow for
        ' that.
        Dim oDS As New DataSet
        Dim oDSD As New DataSetData
        Dim SQLString As String
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' SQL Server returns seven columns, adding Monitor Type, Monitor Agent and Status
                ' to the four that the MySQL select below returns. Device is a Long, so
                ' concatenating it puts only a number into the statement.
                SQLString = "Select id as 'Id', description as 'Description', oid as 'OID', active as 'Active', monitortype as 'Monitor Type', monitoragent as 'Monitor Agent', StatusSeverity as 'Status' from snmpmonitors with (NOLOCK) where device = " & Device
                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New SqlCommand(SQLString, connection)
                            Using adapter As New SqlDataAdapter
                                adapter.SelectCommand = command
                                adapter.Fill(oDS)
                                If Not IsNothing(oDS.Tables(0).Rows.Count) Then
                                    oDSD.Data = oDS
                                    oDSD.Status = True
                                    oDSD.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    ' A device with no monitors still returns the DataSetData, holding an empty
                    ' table and Status True.
                    Return oDSD
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsByDeviceMinimum : reading data failed ",
                                          ex.Message)
                    Return Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                SQLString = "Select id as 'Id', description as 'Description', oid as 'OID', active as 'Active' from snmpmonitors where device = " & Device
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(SQLString, connection)
                            Using adapter As New MySqlDataAdapter
                                adapter.SelectCommand = command
                                adapter.Fill(oDS)
                                If Not IsNothing(oDS.Tables(0).Rows.Count) Then
                                    oDSD.Data = oDS
                                    oDSD.Status = True
                                    oDSD.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return oDSD
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsByDeviceMinimum", ex.Message)
                    ' On MySQL a failed read returns the DataSetData object instead of Nothing,
                    ' and Status is set to True only after Fill succeeds. Callers should therefore
                    ' check Status as well as Nothing.
                    Return oDSD
                End Try
            End If
            ' Reached only when the database type matches neither branch.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetAllMonitorsByDeviceMinimum", ex.Message)
            Return Nothing
        Finally
            ' Setting oDSD to Nothing here does not clear the returned value, because Return has
            ' already taken the reference and the caller still receives the object.
            oDSD = Nothing
            oDS = Nothing
            SQLString = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Looks up the rows for one device and OID and returns them as a DataSetData with eight raw
    ''' columns; several rows come back if the table holds duplicates for the pair, and none if the
    ''' pair is unknown. Unlike the other SQL Server selects here, this one has no NOLOCK hint, so
    ''' it reads with normal shared locks.
    ''' </summary>
    Public Function SNMPgetMonitorByDevice(ByVal Device As Long, ByVal OID As String) As DataSetData
        Dim oDS As New DataSet
        Dim oDSD As New DataSetData
        Dim SQLString As String

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                SQLString = "Select id, device, oid, description, interval, active, legend, datatype from snmpmonitors where device = " & Device & " and OID = @OID"
                Try

                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New SqlCommand(SQLString, connection)
                            ' The OID is bound as a parameter instead of being joined into the
                            ' statement. A Nothing OID is sent as an empty string and then matches
                            ' only rows whose OID is empty.
                            command.Parameters.AddWithValue("@OID", If(OID, ""))
                            Using adapter As New SqlDataAdapter
                                adapter.SelectCommand = command
                                adapter.Fill(oDS)
                                If Not IsNothing(oDS.Tables(0).Rows.Count) Then
                                    oDSD.Data = oDS
                                    oDSD.Status = True
                                    oDSD.StatusText = "Data Retrieved"

                                End If
                            End Using
                        End Using
                    End Using
                    Return oDSD
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetMonitorByDevice : reading data failed ",
                                          ex.Message)
                    Return Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                SQLString = "Select id, device, oid, description, `interval`, active, legend, datatype from snmpmonitors where device = " & Device & " and OID = @OID"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(SQLString, connection)
                            ' Same parameter handling as the SQL Server branch, so both databases
                            ' receive the OID value the same way.
                            command.Parameters.AddWithValue("@OID", If(OID, ""))
                            Using adapter As New MySqlDataAdapter
                                adapter.SelectCommand = command
                                adapter.Fill(oDS)
                                If Not IsNothing(oDS.Tables(0).Rows.Count) Then
                                    oDSD.Data = oDS
                                    oDSD.Status = True
                                    oDSD.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return oDSD
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetMonitorByDevice", ex.Message)
                    ' As in SNMPgetAllMonitorsByDeviceMinimum, this MySQL branch returns the
                    ' DataSetData on failure, while the SQL Server branch returns Nothing.
                    Return oDSD
                End Try
            End If
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetMonitorByDevice", ex.Message)
            Return Nothing
        Finally
            oDSD = Nothing
            oDS = Nothing
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps one snmpmonitors row, in the column order of the selects of
    ''' SNMPgetAllMonitorsByMonitorTypeAsList, to a SNMPMonitorConfiguration.
    ''' </summary>
    Private Function SNMPMonitorConfigurationFromRow(row As DataRow) As SNMPMonitorConfiguration
        ' Columns 0 to 14, 19 and 20 are converted without a null check, so a NULL in any of them
        ' throws an InvalidCastException. That exception propagates to the calling select's Catch
        ' and discards the whole result.
        Dim mSnmpMonitor As New SNMPMonitorConfiguration
        mSnmpMonitor.MonitorID = CType(row.Item(0), Integer)
        mSnmpMonitor.Device = CType(row.Item(1), Long)
        mSnmpMonitor.OID = CStr(row.Item(2))
        mSnmpMonitor.Description = CStr(row.Item(3))
        mSnmpMonitor.Interval = CType(row.Item(4), Integer)
        mSnmpMonitor.Active = CBool(row.Item(5))
        mSnmpMonitor.Legend = CStr(row.Item(6))
        mSnmpMonitor.DataType = CInt(row.Item(7))
        mSnmpMonitor.EnableThreshold = CBool(row.Item(8))
        mSnmpMonitor.ThresholdValue = CDbl(row.Item(9))
        mSnmpMonitor.ThresholdCheckType = CInt(row.Item(10))
        mSnmpMonitor.ThresholdAlarmCounts = CInt(row.Item(11))
        mSnmpMonitor.EnableClearThreshold = CBool(row.Item(12))
        mSnmpMonitor.ClearThresholdValue = CDbl(row.Item(13))
        mSnmpMonitor.AlertSeverityLevel = CInt(row.Item(14))
        ' The nullable columns get fixed defaults instead: 3 for Status, empty strings for text,
        ' 0.0 for numbers, ScaleType.None for the scale type and False for notification.
        If Not IsDBNull(row.Item(15)) Then
            mSnmpMonitor.Status = CInt(row.Item(15))
        Else
            mSnmpMonitor.Status = 3
        End If
        If Not IsDBNull(row.Item(16)) Then
            mSnmpMonitor.StatusText = CStr(row.Item(16))
        Else
            mSnmpMonitor.StatusText = ""
        End If
        If Not IsDBNull(row.Item(17)) Then
            mSnmpMonitor.LastValue = CDbl(row.Item(17))
        Else
            mSnmpMonitor.LastValue = 0.0
        End If
        If Not IsDBNull(row.Item(18)) Then
            mSnmpMonitor.LastTextValue = CStr(row.Item(18))
        Else
            mSnmpMonitor.LastTextValue = ""
        End If
        mSnmpMonitor.MonType = CInt(row.Item(19))
        mSnmpMonitor.MonAgentType = CInt(row.Item(20))
        If Not IsDBNull(row.Item(21)) Then
            mSnmpMonitor.ThresholdStrValue = CStr(row.Item(21))
        Else
            mSnmpMonitor.ThresholdStrValue = ""
        End If
        If Not IsDBNull(row.Item(22)) Then
            mSnmpMonitor.ClearThresholdStrValue = CStr(row.Item(22))
        Else
            mSnmpMonitor.ClearThresholdStrValue = ""
        End If
        If Not IsDBNull(row.Item(23)) Then
            mSnmpMonitor.ValueScale = CDbl(row.Item(23))
        Else
            mSnmpMonitor.ValueScale = 0.0
        End If
        If Not IsDBNull(row.Item(24)) Then
            mSnmpMonitor.ValueScaleType = CInt(row.Item(24))
        Else
            mSnmpMonitor.ValueScaleType = ScaleType.None
        End If
        ' DBNull.ToString returns an empty string, so a NULL wql becomes "" without an explicit
        ' IsDBNull test.
        mSnmpMonitor.WQL = row.Item(25).ToString
        If Not IsDBNull(row.Item(26)) Then
            mSnmpMonitor.EnableNotification = CInt(row.Item(26))
        Else
            mSnmpMonitor.EnableNotification = False
        End If
        If Not IsDBNull(row.Item(27)) Then
            ' The list id is kept in its text form, so a stored 12 becomes "12", and a NULL
            ' becomes an empty string.
            mSnmpMonitor.NotificationListID = row.Item(27).ToString
        Else
            mSnmpMonitor.NotificationListID = ""
        End If
        Return mSnmpMonitor
    End Function
#End Region

End Class
