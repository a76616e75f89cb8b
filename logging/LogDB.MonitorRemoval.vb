' Stores and reads SNMP monitor definitions and CPU samples in a logging database that is either
' SQL Server or MySQL, chosen on each call by mDBDatabaseType. Each method builds its SQL text
' first, then opens its own connection from mConnectionsString inside Using blocks, runs one
' command and closes it, so no connection or transaction carries over between calls. Failures are
' not rethrown: they raise LogDBError, and the method either returns a failure value such as -1,
' False or Nothing or, for the Subs, simply ends. The id returned by SNMP_AddMonitor is the id
' SNMP_RemoveMonitor expects and the one Tags_Monitors.MonitorID is joined against when monitors
' are read back by tag.
Option Explicit On
Option Strict On
Option Compare Binary

Imports MySql
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports pelbeVel
Imports pelbeVel.FGUtils
Imports fgLogging.basefunctions
Imports fgLogging.clsLogging

Partial Public Class LogDB
    Implements mdInterface.LogDbClass



#Region "Private Variables"

#End Region

#Region "SNMPMonitors"

    ''' <summary>
    ''' Inserts one monitor row and returns its new id. The id is read back in the same batch by a
    ''' trailing SELECT, which ExecuteScalar picks up because the INSERT yields no result set.
    ''' Numeric and flag fields are concatenated into the text as literals, while the free-text
    ''' fields go as parameters. Returns -1 on any caught failure. If mDBDatabaseType is neither
    ''' MSSQL nor MYSQL, no Return is reached and Long's default 0 comes back.
    ''' </summary>
    Public Function SNMP_AddMonitor(SNMPMonitor As SNMPMonitorConfiguration) As Long
        Dim mSqlStr As String = ""
        ' Integer copies of the Boolean settings, written as 1 or 0 because they are placed into
        ' the SQL text as literals.
        Dim mAct As Integer, MEnableThreshold As Integer, mEnableClearThreshold As Integer, mEnablenotification As Integer
        Try
            ' Reading SNMPMonitor throws NullReferenceException if it is Nothing; the outer Catch
            ' turns that into LogDBError and -1.
            If SNMPMonitor.Active = True Then mAct = 1 Else mAct = 0
            If SNMPMonitor.EnableThreshold = True Then MEnableThreshold = 1 Else MEnableThreshold = 0
            If SNMPMonitor.EnableClearThreshold = True Then mEnableClearThreshold = 1 Else mEnableClearThreshold = 0
            If SNMPMonitor.EnableNotification = True Then mEnablenotification = 1 Else mEnablenotification = 0

            ' This SQL Server form leaves interval unquoted. The MySQL branch rebuilds the whole
            ' string with `interval` quoted and a different identity query, so any column change
            ' must be made in both strings.
            mSqlStr = "INSERT INTO snmpmonitors (device,monitortype, monitoragent, oid, wql, description,interval,active,legend,datatype, enablethreshold, thresholdvalue,thresholdchecktype, thresholdalarmcount, alertseveritylevel, enableclearthreshold, clearthresholdvalue,thresholdstrvalue, clearthresholdstrvalue,enablenotification,notificationlistID) VALUES "
            ' ThresholdValue and ClearThresholdValue use InvariantCulture, so 2.5 is written as
            ' 2.5; under a culture with a comma separator it would become 2,5 and add an extra
            ' item to VALUES, breaking the column count. WQL is the only text inlined, passed
            ' through CheckSQLStr and wrapped in single quotes; the other texts go through the @
            ' parameters.
            mSqlStr &= "(" & SNMPMonitor.Device & "," & SNMPMonitor.MonType & "," & SNMPMonitor.MonAgentType & ",@OID,'" & CheckSQLStr(SNMPMonitor.WQL) & "',@Description," & SNMPMonitor.Interval & "," & mAct & ",@Legend," & SNMPMonitor.DataType & "," & MEnableThreshold & "," & SNMPMonitor.ThresholdValue.ToString(Globalization.CultureInfo.InvariantCulture) & "," & SNMPMonitor.ThresholdCheckType & "," & SNMPMonitor.ThresholdAlarmCounts & "," & SNMPMonitor.AlertSeverityLevel & "," & mEnableClearThreshold & "," & SNMPMonitor.ClearThresholdValue.ToString(Globalization.CultureInfo.InvariantCulture) & ",@ThresholdStrValue,@ClearThresholdStrValue," & mEnablenotification & ",@NotificationListID)"
            ' Scope_Identity returns the identity created in this scope, so rows inserted
            ' elsewhere, such as by a trigger, do not change the id returned.
            mSqlStr &= ";select Scope_Identity()"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Dim mMonitorid As Long
                    Using _SQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                        _SQLConnection.Open()
                        Using _Sqlcmd As New SqlClient.SqlCommand
                            With _Sqlcmd
                                .Connection = _SQLConnection
                                .CommandText = mSqlStr
                                ' If(x, "") replaces Nothing with an empty string so every
                                ' parameter carries a value; a missing OID or Description is
                                ' therefore stored as an empty string rather than NULL.
                                .Parameters.AddWithValue("@OID", If(SNMPMonitor.OID, ""))
                                .Parameters.AddWithValue("@Description", If(SNMPMonitor.Description, ""))
                                .Parameters.AddWithValue("@Legend", If(SNMPMonitor.Legend, ""))
                                .Parameters.AddWithValue("@ThresholdStrValue", If(SNMPMonitor.ThresholdStrValue, ""))
                                .Parameters.AddWithValue("@ClearThresholdStrValue", If(SNMPMonitor.ClearThresholdStrValue, ""))
                                .Parameters.AddWithValue("@NotificationListID", If(SNMPMonitor.NotificationListID, ""))
                                ' SQL Server returns Scope_Identity as a decimal, which CType
                                ' narrows to Long.
                                mMonitorid = CType(.ExecuteScalar(), Long)
                            End With
                        End Using
                    End Using
                    Return mMonitorid
                Catch ex As Exception
                    ' The SQL Server path logs the full exception and the SQL text, which holds
                    ' the inlined values but not the @ parameter values.
                    RaiseEvent LogDBError("SNMP_AddMonitor : Writing data failed ", ex.ToString & " SQLString " & mSqlStr)
                    Return -1
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' `interval` is backquoted because INTERVAL is a reserved word in MySQL.
                mSqlStr = "INSERT INTO snmpmonitors (device,monitortype, monitoragent, oid,wql,description,`interval`,active,legend,datatype, enablethreshold, thresholdvalue,thresholdchecktype, thresholdalarmcount, alertseveritylevel, enableclearthreshold, clearthresholdvalue,thresholdstrvalue, clearthresholdstrvalue,enablenotification,notificationlistID) VALUES "
                mSqlStr &= "(" & SNMPMonitor.Device & "," & SNMPMonitor.MonType & "," & SNMPMonitor.MonAgentType & ",@OID,'" & CheckSQLStr(SNMPMonitor.WQL) & "',@Description," & SNMPMonitor.Interval & "," & mAct & ",@Legend," & SNMPMonitor.DataType & "," & MEnableThreshold & "," & SNMPMonitor.ThresholdValue.ToString(Globalization.CultureInfo.InvariantCulture) & "," & SNMPMonitor.ThresholdCheckType & "," & SNMPMonitor.ThresholdAlarmCounts & "," & SNMPMonitor.AlertSeverityLevel & "," & mEnableClearThreshold & "," & SNMPMonitor.ClearThresholdValue.ToString(Globalization.CultureInfo.InvariantCulture) & ",@ThresholdStrValue,@ClearThresholdStrValue," & mEnablenotification & ",@NotificationListID)"
                ' LAST_INSERT_ID is tracked per connection, and the connection below is private to
                ' this call, so it yields this INSERT's id.
                mSqlStr &= ";select LAST_INSERT_ID()"
                Try
                    Dim mMonitorid As Long
                    Using _Mysqlconnection As New MySqlConnection(mConnectionsString)
                        _Mysqlconnection.Open()
                        Using _Mysqlcmd As New MySqlCommand
                            With _Mysqlcmd
                                .Connection = _Mysqlconnection
                                .CommandText = mSqlStr
                                .Parameters.AddWithValue("@OID", If(SNMPMonitor.OID, ""))
                                .Parameters.AddWithValue("@Description", If(SNMPMonitor.Description, ""))
                                .Parameters.AddWithValue("@Legend", If(SNMPMonitor.Legend, ""))
                                .Parameters.AddWithValue("@ThresholdStrValue", If(SNMPMonitor.ThresholdStrValue, ""))
                                .Parameters.AddWithValue("@ClearThresholdStrValue", If(SNMPMonitor.ClearThresholdStrValue, ""))
                                .Parameters.AddWithValue("@NotificationListID", If(SNMPMonitor.NotificationListID, ""))
                                mMonitorid = CType(.ExecuteScalar(), Long)
                            End With
                        End Using
                    End Using
                    Return mMonitorid
                Catch ex As Exception
                    ' Only the exception message is logged here, without the SQL text.
                    RaiseEvent LogDBError("SNMP_AddMonitor : Writing data failed ", ex.Message)
                    Return -1
                End Try
            End If
        Catch ex As Exception
            ' Reached for failures outside the inner Try blocks, mainly while reading SNMPMonitor
            ' and building the string.
            RaiseEvent LogDBError("SNMP_AddMonitor ", ex.ToString)
            Return -1
        Finally
            mSqlStr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes the monitor row only when both device and id match, so an id that belongs to another
    ''' device is left alone. True means the command ran, not that a row was removed, because the
    ''' count from ExecuteNonQuery is ignored; deleting an id that does not exist still returns
    ''' True.
    ''' </summary>
    Public Function SNMP_RemoveMonitor(Device As Long, MonitorID As Integer) As Boolean
        Dim mSqlStr As String = ""
        Try
            ' Every MonitorID value falls to Case Else, so each call builds the same DELETE.
            Select Case MonitorID

                Case Else
                    ' Both values are numeric, so they are concatenated as plain numbers: for
                    ' Device 7 and MonitorID 12 the text is Delete from snmpmonitors where device
                    ' = 7  And id = 12.
                    mSqlStr = "Delete from snmpmonitors where device = " & Device & "  And id = " & MonitorID
            End Select

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using _SQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                        _SQLConnection.Open()
                        Using _Sqlcmd As New SqlClient.SqlCommand
                            With _Sqlcmd
                                .Connection = _SQLConnection
                                .CommandText = mSqlStr
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_RemoveMonitor : Writing data failed ", ex.ToString & " SQLString " & mSqlStr)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using _Mysqlconnection As New MySqlConnection(mConnectionsString)
                        _Mysqlconnection.Open()
                        Using _Mysqlcmd As New MySqlCommand
                            With _Mysqlcmd
                                .Connection = _Mysqlconnection
                                .CommandText = mSqlStr
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_RemoveMonitor : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_RemoveMonitor ", ex.ToString)
            Return False
        Finally
            mSqlStr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes every snmpmonitors row for the device in a single statement. As with
    ''' SNMP_RemoveMonitor, True only means the DELETE ran, so a device with no monitors still
    ''' yields True. An unrecognised mDBDatabaseType reaches no Return and gives the Boolean default
    ''' False.
    ''' </summary>
    Public Function DeleteAllMonitorsByDevice(Device As Long) As Boolean
        Dim mSqlStr As String = ""
        Try

            mSqlStr = "Delete from snmpmonitors where device = " & Device


            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using _SQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                        _SQLConnection.Open()
                        Using _Sqlcmd As New SqlClient.SqlCommand
                            With _Sqlcmd
                                .Connection = _SQLConnection
                                .CommandText = mSqlStr
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("DeleteAllMonitorsByDevice : Writing data failed ", ex.ToString & " SQLString " & mSqlStr)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using _Mysqlconnection As New MySqlConnection(mConnectionsString)
                        _Mysqlconnection.Open()
                        Using _Mysqlcmd As New MySqlCommand
                            With _Mysqlcmd
                                .Connection = _Mysqlconnection
                                .CommandText = mSqlStr
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("DeleteAllMonitorsByDevice : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("DeleteAllMonitorsByDevice ", ex.ToString)
            Return False
        Finally
            mSqlStr = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns the monitors linked to a tag through the Tags_Monitors join, one
    ''' SNMPMonitorConfiguration per joined row, so a monitor linked to the same tag twice appears
    ''' twice. A null or empty TagID gives an empty list without querying, while a failure on the
    ''' SQL Server path gives Nothing, so callers must handle both.
    ''' </summary>
    Public Function SNMPgetAllMonitorsByTagIdAsList(TagID As String) As List(Of SNMPMonitorConfiguration)
        Dim mSqlStr As String
        Dim mDataset As New DataSet
        Dim ReturnDataSet As New DataSetData
        Dim monitors As New List(Of SNMPMonitorConfiguration)
        Try
            If String.IsNullOrEmpty(TagID) Then
                Return monitors
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The column order of this SELECT is part of the contract: the loop below reads
                ' fields by position 0 to 27, so inserting or reordering a column shifts every
                ' later mapping. WITH (NOLOCK) reads without taking shared locks, so rows from
                ' uncommitted transactions can be returned.
                mSqlStr = "Select id as 'Id', device as 'Device', oid as 'OID', description as 'Description', interval as 'Interval', active as 'Active', legend as 'Legend', datatype as 'Datatype', enablethreshold as 'Enable Threshold', thresholdvalue as 'Threshold Value', thresholdchecktype as 'Threshold Check Type', thresholdalarmcount as 'Threshold Alarmcount', enableclearthreshold as 'Enable Clear Threshold', clearthresholdvalue as 'Clear Threshold Value', alertseveritylevel as 'Alert Severity Level', Statusseverity, Statustext, lastvalue, lasttextvalue,monitortype, monitoragent, thresholdstrvalue, clearthresholdstrvalue, ValueScale, ValueScaleType, wql, enablenotification, notificationlistid from snmpmonitors with (NOLOCK) inner join Tags_Monitors on snmpmonitors.id = Tags_Monitors.MonitorID where Tags_Monitors.TagId = @TagID"
                Try
                    Using _SQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                        _SQLConnection.Open()
                        Using _Sqlcmd As New SqlClient.SqlCommand(mSqlStr, _SQLConnection)
                            ' TagID is sent as a parameter, so it is compared as text without
                            ' being inlined into the query.
                            _Sqlcmd.Parameters.AddWithValue("@TagID", TagID)
                            Using _SqlAdp As New SqlClient.SqlDataAdapter
                                _SqlAdp.SelectCommand = _Sqlcmd
                                _SqlAdp.Fill(mDataset)
                                If Not IsNothing(mDataset.Tables(0).Rows.Count) Then
                                    ' With no matching rows the loop does nothing and an empty
                                    ' list is returned.
                                    For Each row As DataRow In mDataset.Tables(0).Rows
                                        Dim SNMPMonitor As New SNMPMonitorConfiguration
                                        ' Columns 0 to 14, 19 and 20 are cast without a DBNull
                                        ' check. A NULL in any of them throws
                                        ' InvalidCastException, which the Catch below logs before
                                        ' returning Nothing, so one bad row loses the whole
                                        ' result.
                                        SNMPMonitor.MonitorID = CType(row.Item(0), Integer)
                                        SNMPMonitor.Device = CType(row.Item(1), Int64)
                                        SNMPMonitor.OID = CType(row.Item(2), String)
                                        SNMPMonitor.Description = CType(row.Item(3), String)
                                        SNMPMonitor.Interval = CType(row.Item(4), Integer)
                                        SNMPMonitor.Active = CType(row.Item(5), Boolean)
                                        SNMPMonitor.Legend = CType(row.Item(6), String)
                                        SNMPMonitor.DataType = CType(row.Item(7), Integer)
                                        SNMPMonitor.EnableThreshold = CType(row.Item(8), Boolean)
                                        SNMPMonitor.ThresholdValue = CType(row.Item(9), Double)
                                        ' CType from the stored integer to an enum does not
                                        ' validate the value, so a number with no matching member
                                        ' is kept as that raw number; the same holds for MonType
                                        ' and MonAgentType.
                                        SNMPMonitor.ThresholdCheckType = CType(row.Item(10), ThresholdCheckType)
                                        SNMPMonitor.ThresholdAlarmCounts = CType(row.Item(11), Integer)
                                        SNMPMonitor.EnableClearThreshold = CType(row.Item(12), Boolean)
                                        SNMPMonitor.ClearThresholdValue = CType(row.Item(13), Double)
                                        SNMPMonitor.AlertSeverityLevel = CType(row.Item(14), Integer)
                                        If Not IsDBNull(row.Item(15)) Then SNMPMonitor.Status = CType(row.Item(15), Integer) Else SNMPMonitor.Status = 3  'fgStatusUnknown
                                        If Not IsDBNull(row.Item(16)) Then SNMPMonitor.StatusText = CType(row.Item(16), String) Else SNMPMonitor.StatusText = ""
                                        If Not IsDBNull(row.Item(17)) Then SNMPMonitor.LastValue = CType(row.Item(17), Double) Else SNMPMonitor.LastValue = 0
                                        If Not IsDBNull(row.Item(18)) Then SNMPMonitor.LastTextValue = CType(row.Item(18), String) Else SNMPMonitor.LastTextValue = ""
                                        SNMPMonitor.MonType = CType(row.Item(19), MonitorType)
                                        SNMPMonitor.MonAgentType = CType(row.Item(20), MonitorAgentType)
                                        If Not IsDBNull(row.Item(21)) Then SNMPMonitor.ThresholdStrValue = CType(row.Item(21), String) Else SNMPMonitor.ThresholdStrValue = ""
                                        If Not IsDBNull(row.Item(22)) Then SNMPMonitor.ClearThresholdStrValue = CType(row.Item(22), String) Else SNMPMonitor.ClearThresholdStrValue = ""
                                        ' A NULL ValueScale becomes 0 and a NULL ValueScaleType
                                        ' becomes ScaleType.None.
                                        If Not IsDBNull(row.Item(23)) Then SNMPMonitor.ValueScale = CType(row.Item(23), Double) Else SNMPMonitor.ValueScale = 0
                                        If Not IsDBNull(row.Item(24)) Then SNMPMonitor.ValueScaleType = CType(row.Item(24), ScaleType) Else SNMPMonitor.ValueScaleType = ScaleType.None
                                        ' ToString turns a DBNull WQL into an empty string, so no
                                        ' check is needed here.
                                        SNMPMonitor.WQL = row.Item(25).ToString
                                        ' Comparing CInt of the value with zero accepts a bit,
                                        ' tinyint or int column; any non-zero value turns
                                        ' notification on.
                                        If Not IsDBNull(row.Item(26)) Then SNMPMonitor.EnableNotification = (CInt(row.Item(26)) <> 0) Else SNMPMonitor.EnableNotification = False
                                        ' NotificationListID is kept as text, matching the string
                                        ' parameter that SNMP_AddMonitor writes.
                                        If Not IsDBNull(row.Item(27)) Then SNMPMonitor.NotificationListID = row.Item(27).ToString Else SNMPMonitor.NotificationListID = ""
                                        monitors.Add(SNMPMonitor)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return monitors
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsByTagIdAsList : reading data failed ", ex.ToString & " SQLString " & mSqlStr)
                    Return Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' This query differs from the SQL Server one only in quoting `interval` and
                ' dropping the NOLOCK hint.
                mSqlStr = "Select id as 'Id', device as 'Device', oid as 'OID', description as 'Description', `interval` as 'Interval', active as 'Active', legend as 'Legend', datatype as 'Datatype', enablethreshold as 'Enable Threshold', thresholdvalue as 'Threshold Value', thresholdchecktype as 'Threshold Check Type', thresholdalarmcount as 'Threshold Alarmcount', enableclearthreshold as 'Enable Clear Threshold', clearthresholdvalue as 'Clear Threshold Value', alertseveritylevel as 'Alert Severity Level', Statusseverity, Statustext, lastvalue, lasttextvalue,monitortype, monitoragent, thresholdstrvalue, clearthresholdstrvalue, ValueScale, ValueScaleType, wql, enablenotification, notificationlistid from snmpmonitors inner join Tags_Monitors on snmpmonitors.id = Tags_Monitors.MonitorID where Tags_Monitors.TagId = @TagID"
                Try
                    Using _Mysqlconnection As New MySqlConnection(mConnectionsString)
                        _Mysqlconnection.Open()
                        Using _Mysqlcmd As New MySqlCommand(mSqlStr, _Mysqlconnection)
                            _Mysqlcmd.Parameters.AddWithValue("@TagID", TagID)
                            Using _SqlAdp As New MySqlDataAdapter
                                _SqlAdp.SelectCommand = _Mysqlcmd
                                _SqlAdp.Fill(mDataset)
                                If Not IsNothing(mDataset.Tables(0).Rows.Count) Then
                                    ReturnDataSet.Data = mDataset
                                    ReturnDataSet.Status = True
                                    ReturnDataSet.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return monitors
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsByTagIdAsList", ex.Message)
                    Return monitors
                End Try
            End If
            ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetAllMonitorsByTagIdAsList", ex.ToString)
            Return Nothing
        Finally
            ReturnDataSet = Nothing
            mDataset = Nothing
            mSqlStr = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one CPU percentage sample for a device without a cpuid column, so cpuid gets
    ''' whatever the table supplies. DateTime is wrapped in quotes and reaches the database as a
    ''' string literal: for DateTime 123, Device 5 and Data 42 the text is insert into cpuperf
    ''' (timecollected,device, value) values('123', 5,42). Errors raise LogDBError with only the
    ''' message and are not rethrown, so the caller cannot tell that a sample was lost.
    ''' </summary>
    Public Sub WriteDataDeviceCPUPercentStatisticsToDB(DateTime As Long, Device As Long, Data As Integer)
        Dim mStr As String = ""
        Try
            mStr = "insert into cpuperf (timecollected,device, value) values('" & DateTime & "', " & Device & "," & Data & ")"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using _SQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                    _SQLConnection.Open()
                    ' The adapter only holds InsertCommand; the command is executed directly and
                    ' no DataSet update takes place.
                    Using _sqladapter As New SqlClient.SqlDataAdapter
                        _sqladapter.InsertCommand = New SqlClient.SqlCommand(mStr, _SQLConnection)
                        ' Only the SQL Server path applies _SqlCommandTimeout; the MySQL command
                        ' keeps the provider default.
                        _sqladapter.InsertCommand.CommandTimeout = _SqlCommandTimeout
                        _sqladapter.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Using _Mysqlconnection As New MySqlConnection(mConnectionsString)
                    _Mysqlconnection.Open()
                    Using _mysqladapter As New MySqlDataAdapter
                        _mysqladapter.InsertCommand = New MySqlCommand(mStr, _Mysqlconnection)
                        _mysqladapter.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("WriteDataDeviceCPUPercentStatisticsToDB", ex.Message)
        Finally
            mStr = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Works like WriteDataDeviceCPUPercentStatisticsToDB but also writes CPUID into the cpuid
    ''' column. With DateTime 123, Device 5, Data 42 and CPUID 2, the VALUES list is ('123',
    ''' 5,42,2).
    ''' </summary>
    Public Sub WriteDataDeviceCPU_ID_PercentStatisticsToDB(DateTime As Long, Device As Long, Data As Integer, CPUID As Integer)
        Dim mStr As String = ""
        Try
            mStr = "insert into cpuperf (timecollected,device, value, cpuid) values('" & DateTime & "', " & Device & "," & Data & "," & CPUID & ")"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using _SQLConnection As New SqlClient.SqlConnection(mConnectionsString)
                    _SQLConnection.Open()
                    Using _sqladapter As New SqlClient.SqlDataAdapter
                        _sqladapter.InsertCommand = New SqlClient.SqlCommand(mStr, _SQLConnection)
                        _sqladapter.InsertCommand.CommandTimeout = _SqlCommandTimeout
                        _sqladapter.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Using _Mysqlconnection As New MySqlConnection(mConnectionsString)
                    _Mysqlconnection.Open()
                    Using _mysqladapter As New MySqlDataAdapter
                        ' As in the other CPU writer, the MySQL insert sets no timeout and uses
                        ' the provider default.
                        _mysqladapter.InsertCommand = New MySqlCommand(mStr, _Mysqlconnection)
                        _mysqladapter.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
        Catch ex As Exception
            RaiseEvent LogDBError("WriteDataDeviceCPU_ID_PercentStatisticsToDB", ex.Message)
        Finally
            mStr = Nothing
        End Try
    End Sub

#End Region


End Class
