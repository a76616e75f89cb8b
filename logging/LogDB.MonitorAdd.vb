' Reads and writes rows of the snmpmonitors table for this part of LogDB, against either SQL
' Server or MySQL. SNMPgetMonitorByDevice fetches one monitor by device and id and maps its 28
' columns by position onto an SNMPMonitorConfiguration, filling defaults for NULL columns.
' SNMP_AddMonitor inserts a new monitor with its basic fields. Both methods choose a provider from
' mDBDatabaseType and open a fresh connection from mConnectionsString on each call. Neither
' returns an exception to the caller: failures raise the LogDBError event and end in Nothing or
' False.
Imports System.Data.SqlClient
Imports PelbeVel
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Returns the configuration of the monitor with this ID on this device, or Nothing. Nothing
    ''' comes back when no row matches, when a read or conversion fails, or when the database type
    ''' is neither MSSQL nor MYSQL. Errors are reported through LogDBError and are never thrown
    ''' to the caller.
    ''' </summary>
    Public Function SNMPgetMonitorByDevice(Device As Long, ID As Integer) As SNMPMonitorConfiguration
        Dim sql As String = ""
        Dim ds As New DataSet
        ' Result collects the filled DataSet and a status text while the row is read, but the
        ' value handed back to the caller is Res, not Result.
        Dim Result As New DataSetData

        ' The outer handler catches anything raised outside the two inner handlers. Its Finally
        ' clears the three locals on every exit path, including the Return inside the Using
        ' blocks.
        Try
            ' Both branches select the same 28 columns in the same order. The code below reads
            ' them by position (0 to 27), not by name, so adding, removing or reordering a column
            ' in either SELECT shifts every later index.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                'SQL Commando zusammenstellen
                sql = "Select id, device, oid, description, interval, active, legend, datatype, enablethreshold, thresholdvalue, thresholdchecktype, " _
                    & "thresholdalarmcount, enableclearthreshold, clearthresholdvalue, alertseveritylevel, monitortype, monitoragent, " _
                    & "statusseverity, statustext, thresholdstrvalue, clearthresholdstrvalue,valuescale, valuescaletype, lastvalue, lasttextvalue, wql, enablenotification, " _
                    & "notificationlistid from snmpmonitors where device = " & Device & " and id = " & ID

                ' Any failure here (open, fill or one of the CType conversions) is reported as
                ' "reading data failed" and the method returns Nothing. No partly filled object
                ' comes back.
                Try
                    ' Res is created before the query runs, but it is returned only when a row was
                    ' found.
                    Dim Res As New SNMPMonitorConfiguration

                    ' The Using blocks dispose the connection, command and adapter even when
                    ' Return Res leaves from inside them.
                    Using cn As New System.Data.SqlClient.SqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using cmd As New System.Data.SqlClient.SqlCommand(sql, cn)
                            Using adp As New SqlClient.SqlDataAdapter()
                                adp.SelectCommand = cmd
                                ' Fill adds a result table even when no row matches, so Tables(0)
                                ' exists and the row count below is simply zero in that case.
                                adp.Fill(ds)

                                ' Only the first row is mapped and returned. When the count is
                                ' zero, control falls out of the Using blocks to the final Return
                                ' Nothing.
                                If ds.Tables(0).Rows.Count > 0 Then
                                    Result.Data = ds
                                    Result.Status = True
                                    Result.StatusText = "Data Retrieved"

                                    ' Rows(0) is read only when the query returned a row. When no
                                    ' row matches, this block is skipped and the method returns
                                    ' Nothing.
                                    Dim row As DataRow = ds.Tables(0).Rows(0)
                                    ' Columns 0 to 7 have no DBNull check, and neither do 17 and
                                    ' 18. A NULL in any of them makes the conversion throw, which
                                    ' turns the whole call into a LogDBError event and a Nothing
                                    ' result.
                                    Res.MonitorID = CLng(row.Item(0)) 'ID
                                    Res.Device = CType(row.Item(1), Long) 'Device
                                    Res.OID = CType(row.Item(2), String) 'OID
                                    Res.Description = CType(row.Item(3), String) 'Description
                                    Res.Interval = CType(row.Item(4), Integer) 'Interval
                                    Res.Active = CType(row.Item(5), Boolean) 'Active
                                    Res.Legend = CType(row.Item(6), String) 'Legend
                                    Res.DataType = CType(row.Item(7), Integer) 'DataType

                                    ' From here on, nullable columns get fallbacks when NULL:
                                    ' False for flags, 0 for numeric thresholds and scale, and ""
                                    ' for the string thresholds.
                                    If Not IsDBNull(row.Item(8)) Then
                                        Res.EnableThreshold = CType(row.Item(8), Boolean) 'EnableThreshold
                                    Else : Res.EnableThreshold = False
                                    End If

                                    If Not IsDBNull(row.Item(9)) Then
                                        Res.ThresholdValue = CType(row.Item(9), Double) 'ThresholdValue
                                    Else : Res.ThresholdValue = 0
                                    End If

                                    If Not IsDBNull(row.Item(10)) Then
                                        ' CType from the stored integer to the enum does not check
                                        ' the range. A number with no matching member is still
                                        ' stored as that enum value. A NULL falls back to
                                        ' GreaterThanOrEqual.
                                        Res.ThresholdCheckType = CType(row.Item(10), PelbeVel.ThresholdCheckType) 'ThresholdCheckType
                                    Else : Res.ThresholdCheckType = PelbeVel.ThresholdCheckType.GreaterThanOrEqual
                                    End If

                                    If Not IsDBNull(row.Item(11)) Then
                                        ' A NULL alarm count falls back to 1, not 0.
                                        Res.ThresholdAlarmCounts = CType(row.Item(11), Integer) 'ThresholdAlarmCounts
                                    Else : Res.ThresholdAlarmCounts = 1
                                    End If

                                    If Not IsDBNull(row.Item(12)) Then
                                        Res.EnableClearThreshold = CType(row.Item(12), Boolean) 'EnableClearThreshold
                                    Else : Res.EnableClearThreshold = False
                                    End If

                                    If Not IsDBNull(row.Item(13)) Then
                                        Res.ClearThresholdValue = CType(row.Item(13), Double) 'ClearThresholdLoadValue
                                    Else : Res.ClearThresholdValue = 0
                                    End If

                                    If Not IsDBNull(row.Item(14)) Then
                                        ' A NULL severity level falls back to 1.
                                        Res.AlertSeverityLevel = CType(row.Item(14), Integer) 'AlertSeverityLevel
                                    Else : Res.AlertSeverityLevel = 1
                                    End If

                                    If Not IsDBNull(row.Item(15)) Then
                                        ' A NULL monitor type or agent falls back to the SNMP
                                        ' member of the matching enum.
                                        Res.MonType = CType(row.Item(15), MonitorType) 'MonType
                                    Else : Res.MonType = MonitorType.SNMP
                                    End If

                                    If Not IsDBNull(row.Item(16)) Then
                                        Res.MonAgentType = CType(row.Item(16), MonitorAgentType) 'MonAgentType
                                    Else : Res.MonAgentType = MonitorAgentType.SNMP
                                    End If

                                    ' Status is read from the statusseverity column. Like
                                    ' StatusText, it has no NULL fallback.
                                    Res.Status = CType(row.Item(17), Integer) 'Status
                                    Res.StatusText = CType(row.Item(18), String) 'StatusText
                                    If Not IsDBNull(row.Item(19)) Then
                                        Res.ThresholdStrValue = CType(row.Item(19), String) 'ThresholdStrValue
                                    Else : Res.ThresholdStrValue = ""
                                    End If
                                    If Not IsDBNull(row.Item(20)) Then
                                        Res.ClearThresholdStrValue = CType(row.Item(20), String) 'ClearThresholdStrValue
                                    Else : Res.ClearThresholdStrValue = ""
                                    End If

                                    If Not IsDBNull(row.Item(21)) Then
                                        Res.ValueScale = CType(row.Item(21), Double) 'ValueScale
                                    Else : Res.ValueScale = 0
                                    End If

                                    If Not IsDBNull(row.Item(22)) Then
                                        ' Only the three listed integers are mapped. A stored
                                        ' value that matches none of them assigns nothing here, so
                                        ' ValueScaleType keeps whatever the new
                                        ' SNMPMonitorConfiguration held. For example, a stored 9
                                        ' that equals no member leaves the property untouched.
                                        Select Case CType(row.Item(22), Integer) 'Valuescaletype
                                            Case CType(ScaleType.NewValue, Integer)
                                                Res.ValueScaleType = ScaleType.NewValue
                                            Case CType(ScaleType.PercentageValue, Integer)
                                                Res.ValueScaleType = ScaleType.PercentageValue
                                            Case CType(ScaleType.ValuesPerSecond, Integer)
                                                Res.ValueScaleType = ScaleType.ValuesPerSecond
                                        End Select
                                    Else : Res.ValueScaleType = ScaleType.NewValue
                                    End If


                                    ' LastValue and LastTextValue have no Else branch. A NULL
                                    ' leaves them as the constructor set them instead of resetting
                                    ' them.
                                    If Not IsDBNull(row.Item(23)) Then
                                        Res.LastValue = CType(row.Item(23), Double) 'LastValue
                                    End If

                                    If Not IsDBNull(row.Item(24)) Then
                                        Res.LastTextValue = CType(row.Item(24), String) 'LastTextValue
                                    End If

                                    ' ToString on DBNull.Value yields an empty string, so a NULL
                                    ' wql becomes "" without an explicit check.
                                    Res.WQL = row.Item(25).ToString 'WQL

                                    If Not IsDBNull(row.Item(26)) Then
                                        ' The column is converted to Integer before it is
                                        ' assigned. The NULL fallback is False.
                                        Res.EnableNotification = CType(row.Item(26), Integer) 'EnableNotification
                                    Else : Res.EnableNotification = False
                                    End If

                                    If Not IsDBNull(row.Item(27)) Then
                                        ' The id is kept as text through ToString, so a numeric
                                        ' column value such as 12 becomes "12". A NULL becomes "".
                                        Res.NotificationListID = row.Item(27).ToString 'Notification ID
                                    Else : Res.NotificationListID = ""
                                    End If

                                    'As configuration we must read the first record only

                                    Return Res
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The SQL Server branch reports with a "reading data failed" label, while the
                    ' MySQL handlers use the bare method name.
                    RaiseEvent LogDBError("SNMPgetMonitorByDevice : reading data failed ", ex.Message)
                    Return Nothing
                End Try
            ElseIf Me.mDBDatabaseType = DatabaseType.MYSQL Then
                'SQL Commando zusammenstellen
                sql = "Select id, device, oid, description, `interval`, active, legend, datatype, enablethreshold, thresholdvalue, thresholdchecktype, " _
                    & "thresholdalarmcount, enableclearthreshold, clearthresholdvalue, alertseveritylevel, monitortype, monitoragent, " _
                    & "statusseverity, statustext, thresholdstrvalue, clearthresholdstrvalue,valuescale, valuescaletype, lastvalue, lasttextvalue, wql, enablenotification, " _
                    & "notificationlistid from snmpmonitors where device = " & Device & " and id = " & ID

                ' The query differs from the SQL Server one only in the back-quoted `interval`,
                ' because INTERVAL is a reserved word in MySQL. The mapping below repeats the SQL
                ' Server branch column for column, so a change in one must be made in both.
                Try
                    Dim Res As New SNMPMonitorConfiguration

                    ' This branch follows the same pattern: a fresh connection per call, disposed
                    ' by Using even on the early Return.
                    Using cn As New MySqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using cmd As New MySqlCommand(sql, cn)
                            Using adp As New MySqlDataAdapter()
                                adp.SelectCommand = cmd
                                adp.Fill(ds)

                                ' With no matching row the block is skipped and the method falls
                                ' through to the final Return Nothing.
                                If ds.Tables(0).Rows.Count > 0 Then
                                    Result.Data = ds
                                    Result.Status = True
                                    Result.StatusText = "Data Retrieved"

                                    ' Positions 0 to 27 follow the SELECT list above, exactly as
                                    ' in the SQL Server branch.
                                    Dim row As DataRow = ds.Tables(0).Rows(0)
                                    Res.MonitorID = CLng(row.Item(0)) 'ID
                                    Res.Device = CType(row.Item(1), Long) 'Device
                                    Res.OID = CType(row.Item(2), String) 'OID
                                    Res.Description = CType(row.Item(3), String) 'Description
                                    Res.Interval = CType(row.Item(4), Integer) 'Interval
                                    Res.Active = CType(row.Item(5), Boolean) 'Active
                                    Res.Legend = CType(row.Item(6), String) 'Legend
                                    Res.DataType = CType(row.Item(7), Integer) 'DataType

                                    If Not IsDBNull(row.Item(8)) Then
                                        Res.EnableThreshold = CType(row.Item(8), Boolean) 'EnableThreshold
                                    Else : Res.EnableThreshold = False
                                    End If

                                    If Not IsDBNull(row.Item(9)) Then
                                        Res.ThresholdValue = CType(row.Item(9), Double) 'ThresholdValue
                                    Else : Res.ThresholdValue = 0
                                    End If

                                    If Not IsDBNull(row.Item(10)) Then
                                        Res.ThresholdCheckType = CType(row.Item(10), PelbeVel.ThresholdCheckType) 'ThresholdCheckType
                                    Else : Res.ThresholdCheckType = PelbeVel.ThresholdCheckType.GreaterThanOrEqual
                                    End If

                                    If Not IsDBNull(row.Item(11)) Then
                                        Res.ThresholdAlarmCounts = CType(row.Item(11), Integer) 'ThresholdAlarmCounts
                                    Else : Res.ThresholdAlarmCounts = 1
                                    End If

                                    If Not IsDBNull(row.Item(12)) Then
                                        Res.EnableClearThreshold = CType(row.Item(12), Boolean) 'EnableClearThreshold
                                    Else : Res.EnableClearThreshold = False
                                    End If

                                    If Not IsDBNull(row.Item(13)) Then
                                        Res.ClearThresholdValue = CType(row.Item(13), Double) 'ClearThresholdLoadValue
                                    Else : Res.ClearThresholdValue = 0
                                    End If

                                    If Not IsDBNull(row.Item(14)) Then
                                        Res.AlertSeverityLevel = CType(row.Item(14), Integer) 'AlertSeverityLevel
                                    Else : Res.AlertSeverityLevel = 1
                                    End If

                                    If Not IsDBNull(row.Item(15)) Then
                                        Res.MonType = CType(row.Item(15), MonitorType) 'MonType
                                    Else : Res.MonType = MonitorType.SNMP
                                    End If

                                    If Not IsDBNull(row.Item(16)) Then
                                        Res.MonAgentType = CType(row.Item(16), MonitorAgentType) 'MonAgentType
                                    Else : Res.MonAgentType = MonitorAgentType.SNMP
                                    End If

                                    Res.Status = CType(row.Item(17), Integer) 'Status
                                    Res.StatusText = CType(row.Item(18), String) 'StatusText
                                    If Not IsDBNull(row.Item(19)) Then
                                        Res.ThresholdStrValue = CType(row.Item(19), String) 'ThresholdStrValue
                                    Else : Res.ThresholdStrValue = ""
                                    End If
                                    If Not IsDBNull(row.Item(20)) Then
                                        Res.ClearThresholdStrValue = CType(row.Item(20), String) 'ClearThresholdStrValue
                                    Else : Res.ClearThresholdStrValue = ""
                                    End If

                                    If Not IsDBNull(row.Item(21)) Then
                                        Res.ValueScale = CType(row.Item(21), Double) 'ValueScale
                                    Else : Res.ValueScale = 0
                                    End If

                                    ' This maps the same three known scale types. Any other
                                    ' integer leaves ValueScaleType unassigned here.
                                    If Not IsDBNull(row.Item(22)) Then
                                        Select Case CType(row.Item(22), Integer) 'Valuescaletype
                                            Case CType(ScaleType.NewValue, Integer)
                                                Res.ValueScaleType = ScaleType.NewValue
                                            Case CType(ScaleType.PercentageValue, Integer)
                                                Res.ValueScaleType = ScaleType.PercentageValue
                                            Case CType(ScaleType.ValuesPerSecond, Integer)
                                                Res.ValueScaleType = ScaleType.ValuesPerSecond
                                        End Select
                                    Else : Res.ValueScaleType = ScaleType.NewValue
                                    End If

                                    If Not IsDBNull(row.Item(23)) Then
                                        Res.LastValue = CType(row.Item(23), Double) 'LastValue
                                    End If

                                    If Not IsDBNull(row.Item(24)) Then
                                        Res.LastTextValue = CType(row.Item(24), String) 'LastTextValue
                                    End If

                                    Res.WQL = row.Item(25).ToString 'WQL

                                    If Not IsDBNull(row.Item(26)) Then
                                        Res.EnableNotification = CType(row.Item(26), Integer) 'EnableNotification
                                    Else : Res.EnableNotification = False
                                    End If

                                    If Not IsDBNull(row.Item(27)) Then
                                        Res.NotificationListID = row.Item(27).ToString 'Notification ID
                                    Else : Res.NotificationListID = ""
                                    End If

                                    'As configuration we must read the first record only

                                    Return Res
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Read and conversion failures in this branch end as a LogDBError event and a
                    ' Nothing result.
                    RaiseEvent LogDBError("SNMPgetMonitorByDevice", ex.Message)
                    Return Nothing
                End Try
            End If

            ' Reached when no row matched, or when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetMonitorByDevice", ex.Message)
            Return Nothing
        Finally
            ' These assignments run after the return value is fixed, so they do not change what
            ' the caller receives.
            sql = Nothing
            ds = Nothing
            Result = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one monitor row and returns True once the statement completes without an exception.
    ''' Failures return False. If the database type is neither MSSQL nor MYSQL, no branch runs and
    ''' the function ends with the Boolean default, False.
    ''' </summary>
    Public Function SNMP_AddMonitor(Device As Long, OID As String, Description As String, Interval As Long, Active As Boolean, Legend As String, Datatype As Long) As Boolean Implements mdInterface.LogDbClass.SNMP_AddMonitor
        Dim sql As String = ""

        Try
            ' The Active flag is written as 1 or 0 rather than as a Boolean value.
            Dim myActive As Integer
            'Object "Boolean" in Datenbank "0" oder "1"
            If Active = True Then myActive = 1 Else myActive = 0

            'SQL Commando zusammenstellen
            sql = "INSERT INTO snmpmonitors (device,oid,description,interval,active,legend,datatype) VALUES "
            ' Device, Interval, Datatype and the 1/0 flag are written into the statement text as
            ' numbers. Only oid, description and legend go through the @ parameters, which both
            ' providers fill below.
            sql = sql & "(" & Device & ",@oid,@description," & Interval & "," & myActive & ",@legend," & Datatype & ")"

            ' The SQL Server branch uses the statement built above as is. The MySQL branch
            ' rebuilds it with the reserved column name back-quoted.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                'MSSQL
                Try
                    Using cn As New SqlClient.SqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using cmd As New SqlClient.SqlCommand
                            cmd.Connection = cn
                            cmd.CommandText = sql
                            ' A Nothing argument is sent as an empty string rather than passed to
                            ' the parameter as Nothing.
                            cmd.Parameters.AddWithValue("@oid", If(OID, ""))
                            cmd.Parameters.AddWithValue("@description", If(Description, ""))
                            cmd.Parameters.AddWithValue("@legend", If(Legend, ""))
                            ' The affected-row count is not checked. Success means only that no
                            ' exception was raised.
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The SQL Server failure report carries the full exception text plus the
                    ' statement. The MySQL one carries only the exception message.
                    RaiseEvent LogDBError("SNMP_AddMonitor : Writing data failed ", ex.ToString & " SQLString " & sql)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                'MySQL
                sql = "INSERT INTO snmpmonitors (device,oid,description,`interval`,active,legend,datatype) VALUES "
                ' The statement is built the same way, except for `interval`. MySqlCommand accepts
                ' the same @name placeholders, so the parameter code is identical in both
                ' branches.
                sql = sql & "(" & Device & ",@oid,@description," & Interval & "," & myActive & ",@legend," & Datatype & ")"

                Try
                    Using cn As New MySqlConnection(Me.mConnectionsString)
                        cn.Open()
                        Using cmd As New MySqlCommand
                            cmd.Connection = cn
                            cmd.CommandText = sql
                            cmd.Parameters.AddWithValue("@oid", If(OID, ""))
                            cmd.Parameters.AddWithValue("@description", If(Description, ""))
                            cmd.Parameters.AddWithValue("@legend", If(Legend, ""))
                            ' The row is written over a connection opened only for this insert.
                            ' The Using blocks close it before True is returned.
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddMonitor : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Catches anything raised outside the two provider handlers and reports the full
            ' exception text.
            RaiseEvent LogDBError("SNMP_AddMonitor ", ex.ToString)
            Return False
        Finally
            ' Runs on every exit path and does not affect the Boolean already chosen for return.
            sql = Nothing
        End Try
    End Function


End Class
