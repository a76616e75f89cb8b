' Loads SNMP monitor settings from the snmpmonitors table and turns each row into an
' SNMPMonitorConfiguration, either for one device or for every device. mDBDatabaseType picks the
' path. For MSSQL each method runs its own query on mConnectionsString and maps columns by
' position. For MySQL both methods hand the work to SNMPgetAllMonitorsByMonitorTypeAsList, and the
' per-device method then filters the result in memory. Both methods return an empty list when no
' rows match. On any failure they raise LogDBError and return Nothing instead of throwing.
Imports System.Data.SqlClient
Imports logging.My
Imports mdInterface
Imports PelbeVel
Imports fgGlobalSettings
Imports MySql.Data

Partial Public Class LogDB
    Implements LogDbClass



#Region "SNMP"

    ''' <summary>
    ''' Loads every monitor row of one device as typed SNMPMonitorConfiguration objects. Returns an
    ''' empty list when the device has no rows. Returns Nothing when the read fails or the
    ''' database type is not handled.
    ''' </summary>
    Public Function SNMPgetAllMonitorsByDeviceAsList(ByVal Device As Long) As List(Of SNMPMonitorConfiguration)
        ' Declared before the Try so the inner Catch can add the query text to the error report.
        Dim sSQL As String

        Dim monDataset As New DataSet
        ' Starts empty so a query with no matching rows returns an empty list rather than Nothing;
        ' the MySQL branch replaces it with the delegated result.
        Dim monitors As New List(Of SNMPMonitorConfiguration)

        Try

            ' Only MSSQL and MYSQL are handled; any other value of mDBDatabaseType falls through
            ' to the final Else and gets Nothing.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' The loop below reads columns by index, so the order of this select list is what
                ' ties each column to a property; inserting or moving a column shifts every later
                ' mapping. Device is a Long, so its decimal text becomes the filter, e.g. 42 gives
                ' "where device = 42". The NOLOCK hint lets SQL Server read without taking shared
                ' locks, so rows being written at the same moment may be seen uncommitted.
                sSQL = "Select id as 'Id', device as 'Device', oid as 'OID', description as 'Description', interval as 'Interval', active as 'Active', legend as 'Legend', datatype as 'Datatype', enablethreshold as 'Enable Threshold', thresholdvalue as 'Threshold Value', thresholdchecktype as 'Threshold Check Type', thresholdalarmcount as 'Threshold Alarmcount', enableclearthreshold as 'Enable Clear Threshold', clearthresholdvalue as 'Clear Threshold Value', alertseveritylevel as 'Alert Severity Level', Statusseverity, Statustext, lastvalue, lasttextvalue,monitortype, monitoragent, thresholdstrvalue, clearthresholdstrvalue, ValueScale, ValueScaleType, wql, enablenotification, notificationlistid from snmpmonitors with (NOLOCK) where device = " & Device
                Try
                    ' The nested Using blocks dispose the command and adapter and close the
                    ' connection even when an exception leaves them, before the Catch below runs.
                    Using databaseConnection As New SqlClient.SqlConnection(mConnectionsString)
                        databaseConnection.Open()
                        Using sqlCommand As New SqlClient.SqlCommand(sSQL, databaseConnection)
                            Using sqlDataAdapter As New SqlClient.SqlDataAdapter
                                sqlDataAdapter.SelectCommand = sqlCommand
                                ' Fill puts the result set in Tables(0); when the device has no
                                ' rows that table is empty, the loop does nothing, and the empty
                                ' list is returned.
                                sqlDataAdapter.Fill(monDataset)
                                If Not IsNothing(monDataset.Tables(0).Rows.Count) Then
                                    For Each row As DataRow In monDataset.Tables(0).Rows
                                        Dim mon As New SNMPMonitorConfiguration
                                        ' Columns 0 to 14, 19 and 20 get no null check; a DBNull
                                        ' in any of them makes CType throw, which sends control to
                                        ' the Catch and fails the whole call.
                                        mon.MonitorID = CType(row.Item(0), Integer)
                                        mon.Device = CType(row.Item(1), Long)
                                        mon.OID = CType(row.Item(2), String)
                                        mon.Description = CType(row.Item(3), String)
                                        mon.Interval = CType(row.Item(4), Integer)
                                        mon.Active = CType(row.Item(5), Boolean)
                                        mon.Legend = CType(row.Item(6), String)
                                        mon.DataType = CType(row.Item(7), Integer)
                                        mon.EnableThreshold = CType(row.Item(8), Boolean)
                                        mon.ThresholdValue = CType(row.Item(9), Double)
                                        mon.ThresholdCheckType = CType(row.Item(10), ThresholdCheckType)
                                        mon.ThresholdAlarmCounts = CType(row.Item(11), Integer)
                                        mon.EnableClearThreshold = CType(row.Item(12), Boolean)
                                        mon.ClearThresholdValue = CType(row.Item(13), Double)
                                        mon.AlertSeverityLevel = CType(row.Item(14), Integer)
                                        ' The nullable columns from 15 on get fixed defaults
                                        ' instead of failing, so a monitor with no stored state
                                        ' still loads; a null status severity becomes 3.
                                        If Not IsDBNull(row.Item(15)) Then
                                            mon.Status = CType(row.Item(15), Integer)
                                        Else
                                            mon.Status = 3
                                        End If
                                        If Not IsDBNull(row.Item(16)) Then
                                            mon.StatusText = CType(row.Item(16), String)
                                        Else
                                            mon.StatusText = ""
                                        End If
                                        ' A null last value reads as 0, so callers cannot tell
                                        ' "never measured" from a real reading of zero.
                                        If Not IsDBNull(row.Item(17)) Then
                                            mon.LastValue = CType(row.Item(17), Double)
                                        Else
                                            mon.LastValue = 0
                                        End If
                                        If Not IsDBNull(row.Item(18)) Then
                                            mon.LastTextValue = CType(row.Item(18), String)
                                        Else
                                            mon.LastTextValue = ""
                                        End If
                                        ' The stored numbers are converted straight to the enum
                                        ' types, with no check that they match a defined member.
                                        mon.MonType = CType(row.Item(19), MonitorType)
                                        mon.MonAgentType = CType(row.Item(20), MonitorAgentType)
                                        If Not IsDBNull(row.Item(21)) Then
                                            mon.ThresholdStrValue = CType(row.Item(21), String)
                                        Else
                                            mon.ThresholdStrValue = ""
                                        End If
                                        If Not IsDBNull(row.Item(22)) Then
                                            mon.ClearThresholdStrValue = CType(row.Item(22), String)
                                        Else
                                            mon.ClearThresholdStrValue = ""
                                        End If
                                        ' Missing scaling falls back to a factor of 0 with
                                        ' ScaleType.None.
                                        If Not IsDBNull(row.Item(23)) Then
                                            mon.ValueScale = CType(row.Item(23), Double)
                                        Else
                                            mon.ValueScale = 0
                                        End If
                                        If Not IsDBNull(row.Item(24)) Then
                                            mon.ValueScaleType = CType(row.Item(24), ScaleType)
                                        Else
                                            mon.ValueScaleType = ScaleType.None
                                        End If
                                        If Not IsDBNull(row.Item(25)) Then
                                            mon.WQL = row.Item(25).ToString
                                        Else
                                            mon.WQL = ""
                                        End If
                                        If Not IsDBNull(row.Item(26)) Then
                                            ' The column holds an integer flag, and any nonzero
                                            ' value enables notification: 2 gives True, 0 gives
                                            ' False.
                                            mon.EnableNotification = CType(row.Item(26), Integer) <> 0
                                        Else
                                            mon.EnableNotification = False
                                        End If
                                        If Not IsDBNull(row.Item(27)) Then
                                            ' The list id is kept as text whatever the column
                                            ' type, e.g. a stored 7 becomes "7".
                                            mon.NotificationListID = row.Item(27).ToString
                                        Else
                                            mon.NotificationListID = ""
                                        End If


                                        monitors.Add(mon)

                                    Next
                                End If
                            End Using
                        End Using
                    End Using

                    ' Reached only when every row was mapped, so a caller gets either the complete
                    ' list or Nothing, never a partial one.
                    Return monitors
                Catch ex As Exception
                    ' Reports the full exception and the SQL that was run, so the failing query
                    ' can be replayed.
                    RaiseEvent LogDBError("SNMPgetAllMonitorsByDeviceAsList : reading data failed ", ex.ToString & " SQLString " & sSQL)

                    Return Nothing
                End Try



            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL rows are read and mapped, in the column order above, by
                ' SNMPgetAllMonitorsByMonitorTypeAsList; the monitors of this device are kept.
                monitors = SNMPgetAllMonitorsByMonitorTypeAsList(Nothing)
                ' A failed MySQL read is passed on as Nothing rather than being filtered.
                If IsNothing(monitors) Then Return Nothing
                ' FindAll builds a new list holding only this device's monitors; if none match,
                ' the result is empty, not Nothing.
                Return monitors.FindAll(Function(mon) mon.Device = Device)

            Else
                ' some other database type
                Return Nothing

            End If


        Catch ex As Exception

            ' Catches failures outside the inner MSSQL Try, such as an exception thrown from the
            ' MySQL branch, and keeps the same contract of logging and returning Nothing.
            RaiseEvent LogDBError("SNMPgetAllMonitorsByDeviceAsList", ex.ToString)
            Return Nothing
        Finally

            ' Runs after the return value is fixed, so clearing these locals does not affect the
            ' list the caller receives.
            monDataset = Nothing

            sSQL = Nothing


        End Try

    End Function

    ''' <summary>
    ''' Same mapping as SNMPgetAllMonitorsByDeviceAsList, but over every monitor row with no device
    ''' filter. Returns an empty list when the table is empty. Returns Nothing on a read failure
    ''' or an unhandled database type.
    ''' </summary>
    Public Function SNMPgetAllMonitorsAsList() As List(Of SNMPMonitorConfiguration)
        ' Kept outside the Try for the same reason as in SNMPgetAllMonitorsByDeviceAsList, so the
        ' Catch can log the query.
        Dim sSQL As String

        Dim monDataset As New DataSet
        Dim monitors As New List(Of SNMPMonitorConfiguration)

        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' Same column list and order as the per-device query, with no where clause, so
                ' both loops share one index-to-property mapping.
                sSQL = "Select id as 'Id', device as 'Device', oid as 'OID', description as 'Description', interval as 'Interval', active as 'Active', legend as 'Legend', datatype as 'Datatype', enablethreshold as 'Enable Threshold', thresholdvalue as 'Threshold Value', thresholdchecktype as 'Threshold Check Type', thresholdalarmcount as 'Threshold Alarmcount', enableclearthreshold as 'Enable Clear Threshold', clearthresholdvalue as 'Clear Threshold Value', alertseveritylevel as 'Alert Severity Level', Statusseverity, Statustext, lastvalue, lasttextvalue,monitortype, monitoragent, thresholdstrvalue, clearthresholdstrvalue, ValueScale, ValueScaleType, wql, enablenotification, notificationlistid from snmpmonitors with (NOLOCK)"
                Try
                    Using databaseConnection As New SqlClient.SqlConnection(mConnectionsString)
                        databaseConnection.Open()
                        Using sqlCommand As New SqlClient.SqlCommand(sSQL, databaseConnection)
                            Using sqlDataAdapter As New SqlClient.SqlDataAdapter
                                sqlDataAdapter.SelectCommand = sqlCommand
                                sqlDataAdapter.Fill(monDataset)
                                If Not IsNothing(monDataset.Tables(0).Rows.Count()) Then
                                    ' The mapping matches SNMPgetAllMonitorsByDeviceAsList field
                                    ' for field, so a change to the column list has to be made in
                                    ' both methods and in the MySQL reader.
                                    For Each row As DataRow In monDataset.Tables(0).Rows
                                        Dim mon As New SNMPMonitorConfiguration
                                        mon.MonitorID = CType(row.Item(0), Integer)
                                        mon.Device = CType(row.Item(1), Long)
                                        mon.OID = CType(row.Item(2), String)
                                        mon.Description = CType(row.Item(3), String)
                                        mon.Interval = CType(row.Item(4), Integer)
                                        mon.Active = CType(row.Item(5), Boolean)
                                        mon.Legend = CType(row.Item(6), String)
                                        mon.DataType = CType(row.Item(7), Integer)
                                        mon.EnableThreshold = CType(row.Item(8), Boolean)
                                        mon.ThresholdValue = CType(row.Item(9), Double)
                                        mon.ThresholdCheckType = CType(row.Item(10), ThresholdCheckType)
                                        mon.ThresholdAlarmCounts = CType(row.Item(11), Integer)
                                        mon.EnableClearThreshold = CType(row.Item(12), Boolean)
                                        mon.ClearThresholdValue = CType(row.Item(13), Double)
                                        mon.AlertSeverityLevel = CType(row.Item(14), Integer)
                                        If Not IsDBNull(row.Item(15)) Then
                                            mon.Status = CType(row.Item(15), Integer)
                                        Else
                                            mon.Status = 3
                                        End If
                                        If Not IsDBNull(row.Item(16)) Then
                                            mon.StatusText = CType(row.Item(16), String)
                                        Else
                                            mon.StatusText = ""
                                        End If
                                        If Not IsDBNull(row.Item(17)) Then
                                            mon.LastValue = CType(row.Item(17), Double)
                                        Else
                                            mon.LastValue = 0
                                        End If
                                        If Not IsDBNull(row.Item(18)) Then
                                            mon.LastTextValue = CType(row.Item(18), String)
                                        Else
                                            mon.LastTextValue = ""
                                        End If
                                        mon.MonType = CType(row.Item(19), MonitorType)
                                        mon.MonAgentType = CType(row.Item(20), MonitorAgentType)
                                        If Not IsDBNull(row.Item(21)) Then
                                            mon.ThresholdStrValue = CType(row.Item(21), String)
                                        Else
                                            mon.ThresholdStrValue = ""
                                        End If
                                        If Not IsDBNull(row.Item(22)) Then
                                            mon.ClearThresholdStrValue = CType(row.Item(22), String)
                                        Else
                                            mon.ClearThresholdStrValue = ""
                                        End If
                                        If Not IsDBNull(row.Item(23)) Then
                                            mon.ValueScale = CType(row.Item(23), Double)
                                        Else
                                            mon.ValueScale = 0
                                        End If
                                        If Not IsDBNull(row.Item(24)) Then
                                            mon.ValueScaleType = CType(row.Item(24), ScaleType)
                                        Else
                                            mon.ValueScaleType = ScaleType.None
                                        End If
                                        ' Unlike the per-device method, there is no DBNull test
                                        ' here; ToString on DBNull gives an empty string, so a
                                        ' null wql still yields "".
                                        mon.WQL = row.Item(25).ToString

                                        If Not IsDBNull(row.Item(26)) Then
                                            mon.EnableNotification = CType(row.Item(26), Integer) <> 0
                                        Else
                                            mon.EnableNotification = False
                                        End If

                                        If Not IsDBNull(row.Item(27)) Then
                                            mon.NotificationListID = row.Item(27).ToString
                                        Else
                                            mon.NotificationListID = ""
                                        End If

                                        monitors.Add(mon)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using

                    ' As in the per-device method, this is returned only after every row has been
                    ' mapped.
                    Return monitors
                Catch ex As Exception

                    ' The message names this method, so log entries show which of the two loaders
                    ' failed.
                    RaiseEvent LogDBError("SNMPgetAllMonitorsAsList : reading data failed ", ex.ToString & " SQLString " & sSQL)

                    Return Nothing
                End Try



            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL rows are read and mapped, in the column order above, by
                ' SNMPgetAllMonitorsByMonitorTypeAsList.
                Return SNMPgetAllMonitorsByMonitorTypeAsList(Nothing)

            Else
                ' some other database type
                Return Nothing

            End If


        Catch ex As Exception

            ' Covers exceptions from the MySQL delegation that the inner MSSQL Catch does not see.
            RaiseEvent LogDBError("SNMPgetAllMonitorsAsList", ex.ToString)
            Return Nothing
        Finally

            ' The result is already fixed when this runs, so these assignments do not change what
            ' is returned.
            monDataset = Nothing

            sSQL = Nothing


        End Try

    End Function


#End Region


End Class
