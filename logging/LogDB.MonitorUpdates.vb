' Reads and writes monitor configuration rows, and every method sends the same statement to either
' SQL Server or MySQL depending on mDBDatabaseType. Each call opens its own connection from
' mConnectionsString, runs one command and disposes the connection before returning; calls share
' no state beyond these class fields and _SqlCommandTimeout. Errors are not thrown to callers:
' they are raised through the LogDBError event and turned into False or zero, so callers must
' check the return value. The monitorlist methods add, look up and delete rows keyed by group id,
' and the snmpmonitors methods count active monitors on a device and rewrite one monitor row by
' its id.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient


Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Inserts one monitorlist row and returns True once the insert has run. It returns False if
    ''' the insert fails, or if mDBDatabaseType is neither MSSQL nor MYSQL, because no branch runs
    ''' and a Boolean function with no Return gives False.
    ''' </summary>
    Public Function AddMonitorToMonitorList(MonitorGroupId As Integer, MonitorId As Integer, MonitorType As Integer, device As String) As Boolean
        Dim sqlstring As String = ""
        Try
            ' The three integer ids are placed directly in the text, and only device is sent as a
            ' parameter. For example, (3, 17, 2, "host") becomes VALUES (3,17,2,@device) with
            ' @device set to "host".
            sqlstring = "INSERT INTO MONITORLIST (monitorgroupid, monitorid, monitortype, device) VALUES (" & MonitorGroupId & "," & MonitorId & "," & MonitorType & ",@device)"
            ' The statement text is built once before this branch because both engines accept the
            ' same INSERT syntax.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using SQLconnection As New SqlConnection(mConnectionsString)
                        SQLconnection.Open()
                        Using Sqlcommand As New SqlCommand
                            Sqlcommand.Connection = SQLconnection
                            Sqlcommand.CommandText = sqlstring
                            ' A Nothing device is stored as an empty string, so later lookups must
                            ' pass "" to find that row.
                            Sqlcommand.Parameters.AddWithValue("@device", If(device, ""))
                            Sqlcommand.ExecuteNonQuery()
                            ' Returning inside the Using blocks still disposes the command and the
                            ' connection before the function exits.
                            Return True
                        End Using
                    End Using

                Catch ex As Exception
                    ' The SQL Server branch logs the full exception and the statement, while the
                    ' MySQL branch below logs only ex.Message.
                    RaiseEvent LogDBError("AddMonitorToMonitorList : Writing data failed ", ex.ToString() & "SQLString " & sqlstring)

                    Return False
                End Try
            Else
                If mDBDatabaseType = DatabaseType.MYSQL Then
                    Try
                        Using SQLconnection As New MySqlConnection(mConnectionsString)
                            SQLconnection.Open()
                            Using Sqlcommand As New MySqlCommand
                                Sqlcommand.Connection = SQLconnection
                                Sqlcommand.CommandText = sqlstring
                                Sqlcommand.Parameters.AddWithValue("@device", If(device, ""))
                                Sqlcommand.ExecuteNonQuery()
                                Return True
                            End Using
                        End Using
                    Catch ex As Exception
                        RaiseEvent LogDBError("AddMonitorToMonitorList : Writing data failed ", ex.Message)
                        Return False
                    End Try
                End If
            End If
        Catch ex As Exception
            ' The outer handler only catches errors raised outside the inner Try blocks, such as
            ' an error while the statement text is built.
            RaiseEvent LogDBError("AddMonitorToMonitorList ", ex.ToString)
            Return False
        Finally

            ' Finally runs after every Return above, so the text is cleared on success and on
            ' failure.
            sqlstring = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a row matches all four values: group, monitor id, type and device.
    ''' Because device is compared as a parameter, a Nothing device is matched as "" in the same way
    ''' AddMonitorToMonitorList stores it.
    ''' </summary>
    Public Function checkIfMonitorExistInMonitorlist(MonitorGroupID As Integer, MonitorID As Integer, MonitorType As Integer, Device As String) As Boolean
        Dim sqlstring As String = ""
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' In this query, device is the only value sent as a parameter, and the three
                ' integers are written into the text.
                sqlstring = "select monitorid from monitorlist where monitorid = " & MonitorID & " and monitortype = " & MonitorType & " and device = @device and monitorgroupid = " & MonitorGroupID
                Try
                    Using SQLconnection As New SqlConnection(mConnectionsString)
                        ' The DataSet is created here, so the IsNothing check below always passes,
                        ' and the result depends only on the row count.
                        Dim mydataset As New DataSet
                        SQLconnection.Open()
                        Using adapter As New SqlDataAdapter
                            adapter.SelectCommand = New SqlCommand(sqlstring, SQLconnection)
                            adapter.SelectCommand.Parameters.AddWithValue("@device", If(Device, ""))
                            adapter.SelectCommand.ExecuteNonQuery()
                            ' Fill places the rows returned by the select into Tables(0). One or
                            ' more rows means the monitor is already listed.
                            adapter.Fill(mydataset)
                            If Not IsNothing(mydataset) Then
                                If mydataset.Tables.Count > 0 Then
                                    ' Example: if row (groupid 3, id 17, type 2, device "host")
                                    ' exists, the same four arguments fill one row and the
                                    ' function returns True. With type 4, zero rows are filled and
                                    ' it returns False.
                                    If mydataset.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("checkIfMonitorExistInMonitorlist ", ex.ToString & " sqlString " & sqlstring)
                    Return False
                End Try
            End If

            ' This is a separate If rather than an ElseIf, but the SQL Server branch above always
            ' returns, so only MySQL reaches this point.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlstring = "select monitorid from monitorlist where monitorid = " & MonitorID & " and monitortype = " & MonitorType & " and device = @device and monitorgroupid = " & MonitorGroupID
                Try
                    Dim mydataset As New DataSet
                    Using SQLconnection As New MySqlConnection(mConnectionsString)
                        SQLconnection.Open()
                        Using adapter As New MySqlDataAdapter
                            adapter.SelectCommand = New MySqlCommand(sqlstring, SQLconnection)
                            adapter.SelectCommand.Parameters.AddWithValue("@device", If(Device, ""))
                            adapter.Fill(mydataset)
                            If Not IsNothing(mydataset) Then
                                If mydataset.Tables.Count > 0 Then
                                    If mydataset.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If
                            End If
                        End Using
                    End Using
                    ' This line is reached only if none of the returns inside the Using blocks
                    ' ran, and in that case the monitor counts as absent.
                    Return False
                Catch ex As Exception
                    RaiseEvent LogDBError("checkIfMonitorExistInMonitorlist ", ex.ToString & " sqlString " & sqlstring)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' When mDBDatabaseType matches neither engine, no query runs and the function gives
            ' the Boolean default, False.
            RaiseEvent LogDBError("checkIfMonitorExistInMonitorlist ", ex.ToString)
            Return False
        Finally
            sqlstring = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every monitorlist row whose monitorgroupid equals the argument, even though the
    ''' argument is named MonitorListID. It returns True after the delete runs, whether or not any
    ''' rows were removed, so an empty group also gives True.
    ''' </summary>
    Public Function RemoveAllMonitorsFromMonitorList(MonitorListID As Integer) As Boolean
        Dim sqlstring As String = ""
        Try
            ' The same DELETE text is used for both engines because it holds only an integer and
            ' no engine-specific syntax.
            sqlstring = "Delete from monitorlist where monitorgroupid = " & MonitorListID
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using SQLconnection As New SqlConnection(mConnectionsString)
                        SQLconnection.Open()
                        Using Sqlcommand As New SqlCommand
                            Sqlcommand.Connection = SQLconnection
                            Sqlcommand.CommandText = sqlstring
                            Sqlcommand.ExecuteNonQuery()
                        End Using
                    End Using
                    ' This Return comes after the Using blocks close, so the connection is already
                    ' disposed when True is returned.
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("RemoveAllMonitorsFromMonitorList : Writing data failed ", ex.ToString() & " SQLString " & sqlstring)
                    Return False
                End Try
            Else
                If mDBDatabaseType = DatabaseType.MYSQL Then
                    Try
                        Using SQLconnection As New MySqlConnection(mConnectionsString)
                            SQLconnection.Open()
                            Using Sqlcommand As New MySqlCommand
                                Sqlcommand.Connection = SQLconnection
                                Sqlcommand.CommandText = sqlstring
                                Sqlcommand.ExecuteNonQuery()
                            End Using
                        End Using
                        Return True
                    Catch ex As Exception
                        ' As in the other methods, MySQL failures report only the exception
                        ' message and not the statement text.
                        RaiseEvent LogDBError("RemoveAllMonitorsFromMonitorList : Writing data failed ", ex.Message)
                        Return False
                    End Try
                End If
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("RemoveAllMonitorsFromMonitorList ", ex.ToString)
            Return False
        Finally
            sqlstring = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts active snmpmonitors rows on one device that have the given statusseverity. It returns
    ''' 0 when no rows match, when the read fails, or when mDBDatabaseType matches neither engine.
    ''' </summary>
    Public Function getServicesStatusByDevice(Device As String, StatusSeverity As Integer) As Integer
        Dim sqlstring As String = ""
        Dim count As Integer = 0
        Dim mydataset As New DataSet
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The device string goes through INET_ATON before it is written into the query, so
                ' the device column is compared with that converted value. The NOLOCK hint lets
                ' SQL Server read without waiting on row locks held by concurrent writers.
                sqlstring = "select count(device) from snmpmonitors with (NOLOCK) where statusseverity = " & StatusSeverity & " and active = 1 and device = " & INET_ATON(Device)


                Try
                    Using SQLconnection As New SqlConnection(mConnectionsString)
                        SQLconnection.Open()
                        Using SqlCommand As New SqlCommand(sqlstring, SQLconnection)
                            Using adapter As New SqlDataAdapter
                                adapter.SelectCommand = SqlCommand
                                ' Only the SQL Server path applies _SqlCommandTimeout. The MySQL
                                ' command below keeps its default timeout.
                                adapter.SelectCommand.CommandTimeout = _SqlCommandTimeout
                                adapter.Fill(mydataset)
                                ' An aggregate count always returns exactly one row, so Rows(0)
                                ' exists. When nothing matches, that row holds 0, and for example
                                ' three matching monitors give 3.
                                If Not IsNothing((mydataset.Tables(0).Rows.Count)) Then
                                    Dim dr As DataRow = mydataset.Tables(0).Rows(0)
                                    If Not IsDBNull(dr(0)) Then
                                        ' The count value is converted implicitly from the
                                        ' provider's numeric type to Integer.
                                        count = dr(0)
                                    Else
                                        count = 0
                                    End If
                                End If
                            End Using
                        End Using

                    End Using
                    ' count is returned after the Using blocks close, so the connection is
                    ' released first.
                    Return count

                Catch ex As Exception
                    RaiseEvent LogDBError("getServicesStatusByDevice : reading data failed ", ex.ToString() & " Sqlstring " & sqlstring)
                    Return 0

                End Try
            Else
                If mDBDatabaseType = DatabaseType.MYSQL Then
                    ' The MySQL query is the same count without the NOLOCK hint, which is specific
                    ' to SQL Server.
                    sqlstring = "select count(device) from snmpmonitors where statusseverity = " & StatusSeverity & " and active = 1 and device = " & INET_ATON(Device)
                    Try
                        Using SQLconnection As New MySqlConnection(mConnectionsString)
                            SQLconnection.Open()
                            Using SqlCommand As New MySqlCommand(sqlstring, SQLconnection)
                                Using adapter As New MySqlDataAdapter
                                    adapter.SelectCommand = SqlCommand
                                    adapter.Fill(mydataset)
                                    If Not IsNothing((mydataset.Tables(0).Rows.Count)) Then
                                        Dim dr As DataRow = mydataset.Tables(0).Rows(0)
                                        If Not IsDBNull(dr(0)) Then
                                            count = dr(0)
                                        Else
                                            count = 0
                                        End If
                                    End If
                                End Using
                            End Using
                        End Using
                        mydataset = Nothing
                        Return count
                    Catch ex As Exception
                        RaiseEvent LogDBError("getServicesStatusByDevice : reading data failed ", ex.ToString() & " Sqlstring " & sqlstring)
                        ' On a MySQL failure the current count is returned, which is still 0
                        ' unless the failure came after the value was read.
                        Return count
                    End Try
                End If
            End If
            ' Reached only when neither engine matched, and count is then still its initial 0.
            Return count
        Catch ex As Exception
            RaiseEvent LogDBError("getServicesStatusByDevice ", ex.ToString)
            Return 0
        Finally
            mydataset = Nothing
            sqlstring = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rewrites oid, description, interval, active, legend and datatype of the snmpmonitors row
    ''' with the given id. It returns True once the update runs, even if no row has that id, and
    ''' returns False on error or when neither engine matches.
    ''' </summary>
    Public Function SNMP_UpdateMonitor(monitorid As Integer, Device As Long, OID As String, Description As String, Interval As Long, Active As Boolean, Legend As String, Datatype As Long) As Boolean
        Dim sqlstring As String = ""
        Try
            Dim _Active As Integer

            ' active is stored as 1 or 0, so the Boolean is mapped to an integer before being put
            ' into the text.
            If Active = True Then
                _Active = 1
            Else
                _Active = 0
            End If

            ' The text strings are sent as parameters, while the numeric fields are written in
            ' directly. ROWLOCK is SQL Server syntax, so this text is used only by the SQL Server
            ' branch.
            sqlstring = "update snmpmonitors with (ROWLOCK) set oid = @oid, description = @description, interval = " & Interval & ",active = " & _Active & ", legend = @legend, datatype = " & Datatype & " where id = " & monitorid

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using SQLconnection As New SqlConnection(mConnectionsString)
                        SQLconnection.Open()
                        Using Sqlcommand As New SqlCommand
                            Sqlcommand.Connection = SQLconnection
                            Sqlcommand.CommandText = sqlstring
                            Sqlcommand.CommandTimeout = _SqlCommandTimeout
                            ' Nothing values for oid, description and legend are stored as empty
                            ' strings.
                            Sqlcommand.Parameters.AddWithValue("@oid", If(OID, ""))
                            Sqlcommand.Parameters.AddWithValue("@description", If(Description, ""))
                            Sqlcommand.Parameters.AddWithValue("@legend", If(Legend, ""))


                            Sqlcommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateMonitor : Writing data failed ", ex.ToString() & " SQLString " & sqlstring)
                    Return False
                End Try
            Else
                If mDBDatabaseType = DatabaseType.MYSQL Then
                    ' The MySQL text drops the ROWLOCK hint and quotes interval in backticks
                    ' because INTERVAL is a reserved word in MySQL.
                    sqlstring = "update snmpmonitors set oid = @oid, description = @description, `interval` = " & Interval & ",active = " & _Active & ", legend = @legend, datatype = " & Datatype & " where id = " & monitorid

                    Try
                        Using SQLconnection As New MySqlConnection(mConnectionsString)
                            SQLconnection.Open()
                            Using Sqlcommand As New MySqlCommand
                                Sqlcommand.Connection = SQLconnection
                                Sqlcommand.CommandText = sqlstring
                                Sqlcommand.Parameters.AddWithValue("@oid", If(OID, ""))
                                Sqlcommand.Parameters.AddWithValue("@description", If(Description, ""))
                                Sqlcommand.Parameters.AddWithValue("@legend", If(Legend, ""))
                                Sqlcommand.ExecuteNonQuery()
                            End Using
                        End Using
                        Return True
                    Catch ex As Exception
                        RaiseEvent LogDBError("SNMP_UpdateMonitor : Writing data failed ", ex.Message)
                        Return False
                    End Try
                End If
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_UpdateMonitor ", ex.ToString)
            Return False
        Finally
            sqlstring = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the full configuration of one snmpmonitors row from an SNMPMonitorConfiguration.
    ''' This includes the threshold, clear-threshold, scaling and notification fields as well as the
    ''' basic fields, and the row is found by SNMPMonitor.MonitorID.
    ''' </summary>
    Public Function SNMP_UpdateMonitor(SNMPMonitor As PelbeVel.SNMPMonitorConfiguration) As Boolean
        Dim sqlstring As String = ""
        Try
            Dim _Active As Integer
            Dim _EnableThreshold As Integer
            Dim _EnableClearThreshold As Integer
            Dim _EnableNotification As Integer

            ' The four Boolean flags are each mapped to 1 or 0 because they are written into the
            ' SQL text as integers.
            If SNMPMonitor.Active = True Then
                _Active = 1
            Else
                _Active = 0
            End If

            If SNMPMonitor.EnableThreshold = True Then
                _EnableThreshold = 1
            Else
                _EnableThreshold = 0
            End If

            If SNMPMonitor.EnableClearThreshold = True Then
                _EnableClearThreshold = 1
            Else
                _EnableClearThreshold = 0
            End If

            If SNMPMonitor.EnableNotification = True Then
                _EnableNotification = 1
            Else
                _EnableNotification = 0
            End If

            ' Numeric and flag fields are concatenated into the text, and every string-valued
            ' field is bound as a named parameter. The parameter names here must match the
            ' AddWithValue calls below.
            sqlstring = "update snmpmonitors set " &
                "wql = @wql, " &
                "oid = @oid, " &
                "description = @description, " &
                "interval = " & SNMPMonitor.Interval & "," &
                "active = " & _Active & "," &
                " legend = @legend," &
                " datatype = " & SNMPMonitor.DataType & ", " &
                "enablethreshold = " & _EnableThreshold & ", " &
                "thresholdvalue = @thresholdvalue, " &
                "thresholdchecktype = " & SNMPMonitor.ThresholdCheckType & ", " &
                "thresholdalarmcount = " & SNMPMonitor.ThresholdAlarmCounts & ", " &
                "alertseveritylevel = " & SNMPMonitor.AlertSeverityLevel & ", " &
                "enableclearthreshold = " & _EnableClearThreshold & ", " &
                "clearthresholdvalue = @clearthresholdvalue, " &
                "thresholdstrvalue = @thresholdstrvalue, " &
                "clearthresholdstrvalue = @clearthresholdstrvalue, " &
                "valuescale=" & SNMPMonitor.ValueScale.ToString(Globalization.CultureInfo.InvariantCulture) & ", " &
                "valuescaletype=" & SNMPMonitor.ValueScaleType & ", " &
                "enablenotification=" & _EnableNotification & ", " &
                "notificationlistid = @notificationlistid" &
                " where id = " & SNMPMonitor.MonitorID

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using SQLconnection As New SqlConnection(mConnectionsString)
                        SQLconnection.Open()
                        Using Sqlcommand As New SqlCommand
                            Sqlcommand.Connection = SQLconnection
                            Sqlcommand.CommandText = sqlstring
                            ' Nothing string values for these parameters are stored as empty
                            ' strings, like in the other update methods.
                            Sqlcommand.Parameters.AddWithValue("@oid", If(SNMPMonitor.OID, ""))
                            Sqlcommand.Parameters.AddWithValue("@description", If(SNMPMonitor.Description, ""))
                            Sqlcommand.Parameters.AddWithValue("@legend", If(SNMPMonitor.Legend, ""))
                            Sqlcommand.Parameters.AddWithValue("@thresholdstrvalue", If(SNMPMonitor.ThresholdStrValue, ""))
                            Sqlcommand.Parameters.AddWithValue("@clearthresholdstrvalue", If(SNMPMonitor.ClearThresholdStrValue, ""))
                            Sqlcommand.Parameters.AddWithValue("@notificationlistid", If(SNMPMonitor.NotificationListID, ""))
                            Sqlcommand.Parameters.AddWithValue("@wql", If(SNMPMonitor.WQL, ""))
                            ' Threshold values are normalised to a period decimal separator before
                            ' binding, so "12,5" is stored as "12.5" no matter which locale
                            ' produced it.
                            Sqlcommand.Parameters.AddWithValue("@thresholdvalue", Replace(SNMPMonitor.ThresholdValue, ",", "."))
                            Sqlcommand.Parameters.AddWithValue("@clearthresholdvalue", Replace(SNMPMonitor.ClearThresholdValue, ",", "."))
                            Sqlcommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateMonitor : Writing data failed ", ex.ToString() & " SQLString " & sqlstring)
                    Return False
                End Try
            Else
                If mDBDatabaseType = DatabaseType.MYSQL Then
                    ' This MySQL statement writes the same columns as the SQL Server one,
                    ' including valuescale, valuescaletype and notificationlistid.
                    sqlstring = "update snmpmonitors set " &
                        "wql = @wql, " &
                        "oid = @oid, " &
                        "description = @description, " &
                        "`interval` = " & SNMPMonitor.Interval & "," &
                        "active = " & _Active & "," &
                        " legend = @legend," &
                        " datatype = " & SNMPMonitor.DataType & ", " &
                        "enablethreshold = " & _EnableThreshold & ", " &
                        "thresholdvalue = @thresholdvalue, " &
                        "thresholdchecktype = " & SNMPMonitor.ThresholdCheckType & ", " &
                        "thresholdalarmcount = " & SNMPMonitor.ThresholdAlarmCounts & ", " &
                        "alertseveritylevel = " & SNMPMonitor.AlertSeverityLevel & ", " &
                        "enableclearthreshold = " & _EnableClearThreshold & ", " &
                        "clearthresholdvalue = @clearthresholdvalue, " &
                        "thresholdstrvalue = @thresholdstrvalue, " &
                        "clearthresholdstrvalue = @clearthresholdstrvalue, " &
                        "valuescale=" & SNMPMonitor.ValueScale.ToString(Globalization.CultureInfo.InvariantCulture) & ", " &
                        "valuescaletype=" & SNMPMonitor.ValueScaleType & ", " &
                        "enablenotification=" & _EnableNotification & ", " &
                        "notificationlistid = @notificationlistid" &
                        " where id = " & SNMPMonitor.MonitorID

                    Try
                        Using SQLconnection As New MySqlConnection(mConnectionsString)
                            SQLconnection.Open()
                            Using Sqlcommand As New MySqlCommand
                                Sqlcommand.Connection = SQLconnection
                                Sqlcommand.CommandText = sqlstring
                                Sqlcommand.Parameters.AddWithValue("@oid", If(SNMPMonitor.OID, ""))
                                Sqlcommand.Parameters.AddWithValue("@description", If(SNMPMonitor.Description, ""))
                                Sqlcommand.Parameters.AddWithValue("@legend", If(SNMPMonitor.Legend, ""))
                                Sqlcommand.Parameters.AddWithValue("@thresholdstrvalue", If(SNMPMonitor.ThresholdStrValue, ""))
                                Sqlcommand.Parameters.AddWithValue("@clearthresholdstrvalue", If(SNMPMonitor.ClearThresholdStrValue, ""))
                                Sqlcommand.Parameters.AddWithValue("@notificationlistid", If(SNMPMonitor.NotificationListID, ""))
                                Sqlcommand.Parameters.AddWithValue("@wql", If(SNMPMonitor.WQL, ""))
                                ' The comma-to-period replacement is the same as on the SQL Server
                                ' path, so both engines receive the same threshold text.
                                Sqlcommand.Parameters.AddWithValue("@thresholdvalue", Replace(SNMPMonitor.ThresholdValue, ",", "."))
                                Sqlcommand.Parameters.AddWithValue("@clearthresholdvalue", Replace(SNMPMonitor.ClearThresholdValue, ",", "."))
                                Sqlcommand.ExecuteNonQuery()
                            End Using
                        End Using
                        Return True
                    Catch ex As Exception
                        RaiseEvent LogDBError("SNMP_UpdateMonitor : Writing data failed ", ex.Message)
                        Return False
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Unlike the other methods, this outer handler raises LogDBError only when
            ' DebugDBClass is True. It still returns False either way, so the failure is reported
            ' to the caller only through the return value.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("SNMP_UpdateMonitor ", ex.ToString)
            End If

            Return False
        Finally
            sqlstring = Nothing
        End Try
    End Function

End Class
