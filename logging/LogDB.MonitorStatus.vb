' Reads and writes rows of the snmpmonitors table, with a SQL Server branch and a MySQL branch in
' every method, chosen by mDBDatabaseType. Each method builds its SQL text, opens a fresh
' connection from mConnectionsString inside a Using block, and runs one command or fills one
' DataSet; the connection is disposed before returning. Failures are caught rather than thrown and
' are mostly reported through the LogDBError event, after which the method returns False, 0,
' Nothing or a result object whose Status is False. The status update writes statusseverity and
' the last values, and the count and warning-list queries later filter on that severity.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports PelbeVel

Partial Public Class LogDB
    Implements mdInterface.LogDbClass


#Region "Class data"
#End Region


#Region "sqlfunctions"

#Region "Delete"
#Region "Get"
#Region "GetSNMP"

    ''' <summary>
    ''' Saves the latest polling result of one monitor, identified by MonitorID, and returns True
    ''' once the UPDATE has run. An UPDATE that matches no row still returns True, because the
    ''' affected-row count is not checked. On failure LogDBError is raised and False is returned. If
    ''' the database type is neither MSSQL nor MYSQL, no branch runs and the function ends with the
    ''' Boolean default, False.
    ''' </summary>
    Public Function SNMP_UpdateMonitorStatus(ByVal SNMPMonitor As SNMPMonitorConfiguration) As Boolean
        Dim SQLString As String = ""
        Dim Access As Integer
        Try

            ' Active is stored as an integer flag, 1 for True and 0 for False, because it is
            ' concatenated straight into the SQL text.
            If SNMPMonitor.Active = True Then
                Access = 1
            Else
                Access = 0
            End If

            ' Both text columns are cut to their first 255 characters before the write, and the
            ' cut value is stored back into SNMPMonitor's own property; e.g. a 300-character
            ' status text keeps characters 1 to 255. Null or empty text is left as it is.
            If String.IsNullOrEmpty(SNMPMonitor.StatusText) = False Then
                If SNMPMonitor.StatusText.Length > 255 Then
                    SNMPMonitor.StatusText = Microsoft.VisualBasic.Left(SNMPMonitor.StatusText, 255)
                End If
            End If

            If String.IsNullOrEmpty(SNMPMonitor.LastTextValue) = False Then
                If SNMPMonitor.LastTextValue.Length > 255 Then
                    SNMPMonitor.LastTextValue = Microsoft.VisualBasic.Left(SNMPMonitor.LastTextValue, 255)
                End If
            End If

            ' A missing NotificationListID becomes an empty string, so the @NotificationListID
            ' parameter always has a value; this also stores "" back on SNMPMonitor.
            If String.IsNullOrEmpty(SNMPMonitor.NotificationListID) = True Then
                SNMPMonitor.NotificationListID = ""
            End If


            ' SQL Server statement: text columns go through CheckSQLStr, numbers are concatenated,
            ' and only NotificationListID is a parameter. LastValue turns into text by the current
            ' culture, so Replace swaps a decimal comma for a dot; e.g. 3,75 becomes 3.75. ROWLOCK
            ' asks SQL Server to lock only the updated row.
            SQLString = "update snmpmonitors with (ROWLOCK) set " & _
                        "active = " & Access & _
                        ", " & _
                        "statustext = '" & CheckSQLStr(SNMPMonitor.StatusText) & "'" & _
                        ", " & _
                        "statusseverity = " & SNMPMonitor.Status & _
                        ", " & _
                        "lastvalue = " & Replace(SNMPMonitor.LastValue, ",", ".") & _
                        "," & _
                        "lasttextvalue = '" & CheckSQLStr(SNMPMonitor.LastTextValue) & "', " & _
                        "NotificationListID = @NotificationListID " & _
                        "where id = " & SNMPMonitor.MonitorID



            ' Each database branch returns from inside itself, so at most one of the two blocks
            ' runs for a call.
            If mDBDatabaseType = DatabaseType.MSSQL = True Then
                Try
                    ' The Using blocks dispose the command and connection even when
                    ' ExecuteNonQuery throws and control jumps to the Catch.
                    Using DBcon As New SqlConnection(mConnectionsString)

                        DBcon.Open()

                        Using DBCmd As New SqlCommand
                            With DBCmd
                                .Connection = DBcon
                                .CommandText = SQLString
                                .Parameters.AddWithValue("@NotificationListID", SNMPMonitor.NotificationListID)
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using

                    Return True

                Catch ex As Exception
                    ' SQL Server failures log the whole exception plus the SQL text; the MySQL
                    ' branch below logs only ex.Message.
                    RaiseEvent LogDBError("SNMP_UpdateMonitorStatus : Writing data failed ", ex.ToString & " SQLString " & SQLString)
                    Return False
                End Try
            End If

            ' MySQL branch: both text values go as parameters, and LastValue is formatted with
            ' InvariantCulture, so the decimal separator is a dot whatever the machine culture,
            ' e.g. 3.75.
            If mDBDatabaseType = DatabaseType.MYSQL = True Then

                ' This statement writes status text, severity, last value and last text value;
                ' active and NotificationListID keep whatever is already stored.
                SQLString = "update snmpmonitors set " & _
                "statustext = @statustext" & _
                ", " & _
                "statusseverity = " & SNMPMonitor.Status & _
                ", " & _
                "lastvalue = " & SNMPMonitor.LastValue.ToString(Globalization.CultureInfo.InvariantCulture) & _
                ", lasttextvalue = @lasttextvalue" & _
                " where id = " & SNMPMonitor.MonitorID

                Try
                    Using DBcon As New MySqlConnection(mConnectionsString)

                        DBcon.Open()

                        Using DBCmd As New MySqlCommand
                            With DBCmd
                                .Connection = DBcon
                                .CommandText = SQLString
                                ' If(..., "") sends an empty string instead of a null parameter
                                ' when the text is Nothing.
                                .Parameters.AddWithValue("@statustext", If(SNMPMonitor.StatusText, ""))
                                .Parameters.AddWithValue("@lasttextvalue", If(SNMPMonitor.LastTextValue, ""))
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using

                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateMonitorStatus : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' The outer Catch handles errors raised before any database block runs, e.g. a
            ' NullReferenceException when SNMPMonitor itself is Nothing and Active is read.
            RaiseEvent LogDBError("SNMP_UpdateMonitorStatus ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a monitor by device, OID, agent, type and description and reports the outcome in an
    ''' SNMP_Data. A match gives Status True and "Monitor Found"; no match or an error gives Status
    ''' False. On SQL Server the matched row's id is also placed in Value, and when several rows
    ''' match only the first returned row is used. Every path that returns tmp copies OID into the
    ''' result.
    ''' </summary>
    Public Function SNMP_ExistMonitor(ByVal Device As Long, ByVal OID As String, ByVal MonAgent As MonitorAgentType, ByVal montype As MonitorType, ByVal monDescription As String) As SNMP_Data
        Dim SQLString As String = ""
        Dim tmp As New SNMP_Data

        Dim Myds As DataSet = New DataSet

        Try

            ' OID and description are parameters, while device, agent and type are concatenated
            ' into the text. A Nothing OID or description is sent as "", so it matches rows
            ' holding an empty string, not rows holding NULL.
            SQLString = "SELECT device, OID, id from snmpmonitors with (ROWLOCK) where device = " & Device & " and OID = @OID and monitoragent = " & MonAgent & " and monitortype = " & montype & " and description = @description"

            If mDBDatabaseType = DatabaseType.MSSQL = True Then

                Try
                    Using DBcon As New SqlConnection(mConnectionsString), _
                    DBDa As New SqlDataAdapter

                        DBcon.Open()

                        DBDa.SelectCommand = New SqlCommand(SQLString, DBcon)
                        DBDa.SelectCommand.Parameters.AddWithValue("@OID", If(OID, ""))
                        DBDa.SelectCommand.Parameters.AddWithValue("@description", If(monDescription, ""))

                        ' DBcon is already open, so Fill leaves it open, and the Using block
                        ' closes it on every return path.
                        DBDa.Fill(Myds)

                        If IsNothing(Myds) = False Then
                            If Myds.Tables.Count > 0 Then
                                ' Only the first table and its first row are inspected; Fill
                                ' places the result of the single SELECT in Tables(0).
                                If Myds.Tables(0).Rows.Count > 0 Then
                                    'Monitor exist
                                    Dim dRow As DataRow = Myds.Tables(0).Rows(0)

                                    tmp.StatusText = "Monitor Found"
                                    tmp.Status = True
                                    tmp.OID = OID
                                    ' Item(2) is the id column, third in the SELECT list. CInt
                                    ' throws if the id does not fit an Integer, which sends
                                    ' control to the Catch below.
                                    tmp.Value = CInt(dRow.Item(2))
                                    Return tmp
                                Else
                                    tmp.StatusText = "Monitor Not Found"
                                    tmp.Status = False
                                    tmp.OID = OID
                                    Return tmp
                                End If
                            Else
                                tmp.StatusText = "SQL Failed for SNMP_ExistMonitor (No table in dataset)"
                                tmp.Status = False
                                tmp.OID = OID
                                Return tmp
                            End If
                        End If
                    End Using

                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_ExistMonitor : Writing data failed ", ex.ToString & " SQLString " & SQLString)
                    ' StatusText carries the whole exception text, so callers can show the cause
                    ' without reading the log.
                    tmp.StatusText = "SQL Failed for SNMP_ExistMonitor " & ex.ToString

                    tmp.Status = False
                    tmp.OID = OID
                    Return tmp
                End Try
            End If

            ' The MySQL lookup uses the same filter, without the ROWLOCK hint and without the id
            ' column.
            If mDBDatabaseType = DatabaseType.MYSQL = True Then

                ' Value is never filled here.
                SQLString = "SELECT device, OID from snmpmonitors where device = " & Device & " and OID = @OID and monitoragent = " & MonAgent & " and monitortype = " & montype & " and description = @description"

                Try

                    Using DBcon As New MySqlConnection(mConnectionsString), _
                    DBDa As New MySqlDataAdapter

                        DBcon.Open()

                        DBDa.SelectCommand = New MySqlCommand(SQLString, DBcon)
                        DBDa.SelectCommand.Parameters.AddWithValue("@OID", If(OID, ""))
                        DBDa.SelectCommand.Parameters.AddWithValue("@description", If(monDescription, ""))

                        DBDa.Fill(Myds)

                        If IsNothing(Myds) = False Then
                            If Myds.Tables.Count > 0 Then
                                If Myds.Tables(0).Rows.Count > 0 Then
                                    tmp.StatusText = "Monitor Found"
                                    tmp.Status = True
                                    tmp.OID = OID
                                    Return tmp
                                Else
                                    tmp.StatusText = "Monitor Not Found"
                                    tmp.Status = False
                                    tmp.OID = OID
                                    Return tmp
                                End If
                            Else
                                tmp.StatusText = "SQL Failed for SNMP_ExistMonitor (No table in dataset)"
                                tmp.Status = False
                                tmp.OID = OID
                                Return tmp
                            End If
                        Else
                            tmp.StatusText = "SQL Failed for SNMP_ExistMonitor (No dataset)"
                            tmp.Status = False
                            tmp.OID = OID
                            Return tmp
                        End If
                    End Using

                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_ExistMonitor : Writing data failed ", ex.Message)
                    tmp.StatusText = "SQL Failed for SNMP_ExistMonitor " & ex.Message

                    tmp.Status = False
                    tmp.OID = OID
                    Return tmp
                End Try
            End If
            ' Reached only when the database type is neither MSSQL nor MYSQL, so callers must
            ' allow for a Nothing result.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_ExistMonitor ", ex.ToString)
            tmp.StatusText = "SQL Failed for SNMP_ExistMonitor " & ex.ToString

            tmp.Status = False
            tmp.OID = OID
            Return tmp
        Finally
            ' Clearing tmp in Finally does not change what the caller receives, because Return has
            ' already taken the reference before Finally runs.
            tmp = Nothing
            Myds = Nothing
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks only whether a row with the given id exists in snmpmonitors. The row's columns are
    ''' not read, so OID and Value stay unset in the result. A match gives Status True with "Monitor
    ''' Found"; no row gives Status False with "Monitor Not Found"; query errors give Status False
    ''' with the exception text.
    ''' </summary>
    Public Function SNMP_ExistMonitorID(ByVal MonitorID As Integer) As SNMP_Data
        Dim tmp As New SNMP_Data
        Dim SQLString As String

        Dim Myds As DataSet = New DataSet

        Try
            ' MonitorID is an Integer, so the concatenated text holds only its digits.
            SQLString = "SELECT device, OID from snmpmonitors where id = " & MonitorID

            If mDBDatabaseType = DatabaseType.MSSQL = True Then

                Try
                    Using DBcon As New SqlConnection(mConnectionsString), _
                    DBDa As New SqlDataAdapter

                        DBcon.Open()

                        DBDa.SelectCommand = New SqlCommand(SQLString, DBcon)

                        DBDa.Fill(Myds)

                        If IsNothing(Myds) = False Then
                            If Myds.Tables.Count > 0 Then
                                If Myds.Tables(0).Rows.Count > 0 Then
                                    tmp.StatusText = "Monitor Found"
                                    tmp.Status = True
                                    Return tmp
                                Else
                                    tmp.StatusText = "Monitor Not Found"
                                    tmp.Status = False
                                    Return tmp
                                End If
                            Else
                                tmp.StatusText = "SQL Failed for SNMP_ExistMonitorID (No table in dataset)"
                                tmp.Status = False
                                Return tmp
                            End If
                        Else
                            tmp.StatusText = "SQL Failed for SNMP_ExistMonitorID (No dataset)"
                            tmp.Status = False
                            Return tmp
                        End If
                    End Using

                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_ExistMonitorID : Writing data failed ", ex.ToString)
                    tmp.StatusText = "SQL Failed for SNMP_ExistMonitorID " & ex.ToString
                    tmp.Status = False
                    Return tmp
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL = True Then

                ' The MySQL text is identical to the SQL Server one and is simply rebuilt here.
                SQLString = "SELECT device, OID from snmpmonitors where id = " & MonitorID

                Try

                    Using DBcon As New MySqlConnection(mConnectionsString), _
                    DBDa As New MySqlDataAdapter


                        DBcon.Open()

                        DBDa.SelectCommand = New MySqlCommand(SQLString, DBcon)

                        DBDa.Fill(Myds)

                        If IsNothing(Myds) = False Then
                            If Myds.Tables.Count > 0 Then
                                If Myds.Tables(0).Rows.Count > 0 Then
                                    tmp.StatusText = "Monitor Found"
                                    tmp.Status = True
                                    Return tmp
                                Else
                                    tmp.StatusText = "Monitor Not Found"
                                    tmp.Status = False
                                    Return tmp
                                End If
                            Else
                                tmp.StatusText = "SQL Failed for SNMP_ExistMonitorID (No table in dataset)"
                                tmp.Status = False
                                Return tmp
                            End If
                        Else
                            tmp.StatusText = "SQL Failed for SNMP_ExistMonitorID (No dataset)"
                            tmp.Status = False
                            Return tmp
                        End If
                    End Using

                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_ExistMonitorID : Writing data failed ", ex.Message)
                    tmp.StatusText = "SQL Failed for SNMP_ExistMonitorID " & ex.Message
                    tmp.Status = False
                    Return tmp
                End Try
            End If
            ' Nothing is returned when neither database type matches.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_ExistMonitorID ", ex.ToString)
            tmp.StatusText = "SQL Failed for SNMP_ExistMonitorID " & ex.ToString
            tmp.Status = False
            Return tmp
        Finally
            tmp = Nothing
            SQLString = Nothing
            Myds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Counts monitors with a given severity whose device row exists and is active. The enum is
    ''' first mapped to the stored statusseverity code: Default 0, OK 1, Warning 2, Critical 3. Any
    ''' other enum value leaves tmpStatus at the Integer default of 0, so it is counted like
    ''' Default. Any failure or an unknown database type gives 0.
    ''' </summary>
    Public Function SNMPgetMonitorCountsForStatus(ByVal Status As PelbeVel.MonitorStatus) As Integer
        Dim SQLString As String = ""
        Dim MyDs As DataSet = New DataSet
        Dim tmpStatus As Integer
        Select Case Status
            Case MonitorStatus.Default
                tmpStatus = 0
            Case MonitorStatus.Critical
                tmpStatus = 3
            Case MonitorStatus.Warning
                tmpStatus = 2
            Case MonitorStatus.OK
                tmpStatus = 1
        End Select
        Try
            If mDBDatabaseType = DatabaseType.MSSQL = True Then
                ' The query is written as a left outer join, but the WHERE clause requires a
                ' matching devices row with active = 1. Monitors on unknown or inactive devices
                ' are therefore not counted. E.g. for Status Warning the condition becomes
                ' statusseverity = 2.
                SQLString = "select count(snmpmonitors.id) from snmpmonitors left outer join devices on snmpmonitors.device = devices.ipaddress where (Devices.ipaddress = snmpmonitors.device And statusseverity = " & tmpStatus & " And Devices.active = 1)"
                Try
                    Using DBcon As New SqlConnection(mConnectionsString), _
                    DBCmd As New SqlCommand(SQLString, DBcon), _
                    DBDa As New SqlDataAdapter
                        DBcon.Open()
                        DBDa.SelectCommand = DBCmd
                        DBDa.Fill(MyDs)
                        If Not IsNothing(MyDs.Tables(0).Rows.Count) Then
                            ' A count() query returns one row, so Rows(0).Item(0) holds the count;
                            ' it is converted implicitly to the Integer return type.
                            Return MyDs.Tables(0).Rows(0).Item(0)
                        Else
                            Return 0
                        End If
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsWithStatusWarning : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    Return 0
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL = True Then
                SQLString = "select count(snmpmonitors.id) from snmpmonitors left outer join devices on snmpmonitors.device = devices.ipaddress where (Devices.ipaddress = snmpmonitors.device And statusseverity = " & tmpStatus & " And Devices.active = 1)"
                Try
                    Using DBCon As New MySqlConnection(mConnectionsString), _
                    DBCmd As New MySqlCommand(SQLString, DBCon), _
                    DBDa As New MySqlDataAdapter

                        DBCon.Open()
                        DBDa.SelectCommand = DBCmd
                        DBDa.Fill(MyDs)
                        If Not IsNothing(MyDs.Tables(0).Rows.Count) Then
                            Return MyDs.Tables(0).Rows(0).Item(0)
                        Else
                            Return 0
                        End If
                    End Using
                Catch ex As Exception
                    ' MySQL read failures are reported only when DebugDBClass is True; otherwise
                    ' the method just returns 0.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("SNMPgetAllMonitorsWithStatusWarning", ex.Message)
                    End If
                    Return 0
                End Try
            End If
            Return 0
        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetAllMonitorsWithStatusWarning", ex.ToString)
            Return 0
        Finally
            MyDs = Nothing
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists monitors with statusseverity 2 or 0, which the mapping above ties to Warning and
    ''' Default, on known active devices. On success the DataSetData holds the filled DataSet in
    ''' Data, with Status True and "Data Retrieved". A SQL Server error returns Nothing. A MySQL
    ''' error returns the DataSetData without data, and this method does not set its Status or
    ''' StatusText.
    ''' </summary>
    Public Function SNMPgetAllMonitorsWithStatusWarning() As DataSetData
        Dim SQLString As String
        Dim MyDs As DataSet = New DataSet
        Dim DSReturn As New DataSetData
        Try
            If mDBDatabaseType = DatabaseType.MSSQL = True Then
                ' When devices.hostname is null, Hostname falls back to the device number
                ' converted by dbo.inet_ntoa; Monitor falls back to ''. Grouping by every selected
                ' column plus snmpmonitors.device merges rows that are fully identical, such as
                ' those produced by duplicate device rows.
                SQLString = "select isnull(devices.hostname,dbo.inet_ntoa(snmpmonitors.device) ) as 'Hostname',devices.ipaddress, devices.deviceid, snmpmonitors.id, isnull(snmpmonitors.Description,'') as 'Monitor',StatusText, LastTextValue as 'Last Value',statusseverity, monitortype from snmpmonitors left outer join devices on snmpmonitors.device = devices.ipaddress where Devices.ipaddress = snmpmonitors.device And (statusseverity = 2 or statusseverity = 0) And Devices.active = 1 group by devices.hostname, devices.ipaddress, devices.deviceid, snmpmonitors.id,snmpmonitors.device, snmpmonitors.Description,statustext, LastTextValue, statusseverity, monitortype"
                Try
                    Using DBcon As New SqlConnection(mConnectionsString), _
                    DBCmd As New SqlCommand(SQLString, DBcon), _
                    DBDa As New SqlDataAdapter
                        DBcon.Open()
                        DBDa.SelectCommand = DBCmd
                        DBDa.Fill(MyDs)
                        If Not IsNothing(MyDs.Tables(0).Rows.Count) Then
                            DSReturn.Data = MyDs
                            DSReturn.Status = True
                            DSReturn.StatusText = "Data Retrieved"
                        End If
                    End Using
                    Return DSReturn
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsWithStatusWarning : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    Return Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL = True Then
                ' Matches the SQL Server query, except that ifnull and MySQL's built-in inet_ntoa
                ' replace isnull and dbo.inet_ntoa.
                SQLString = "select ifnull(devices.hostname,inet_ntoa(snmpmonitors.device) ) as 'Hostname',devices.ipaddress, devices.deviceid, snmpmonitors.id, ifnull(snmpmonitors.Description,'') as 'Monitor',StatusText, LastTextValue as 'Last Value',statusseverity, monitortype from snmpmonitors left outer join devices on snmpmonitors.device = devices.ipaddress where Devices.ipaddress = snmpmonitors.device And (statusseverity = 2 or statusseverity = 0) And Devices.active = 1 group by devices.hostname, devices.ipaddress, devices.deviceid, snmpmonitors.id,snmpmonitors.device, snmpmonitors.Description,statustext, LastTextValue, statusseverity, monitortype"
                Try
                    Using DBCon As New MySqlConnection(mConnectionsString), _
                    DBCmd As New MySqlCommand(SQLString, DBCon), _
                    DBDa As New MySqlDataAdapter

                        DBCon.Open()
                        DBDa.SelectCommand = DBCmd
                        DBDa.Fill(MyDs)
                        If Not IsNothing(MyDs.Tables(0).Rows.Count) Then
                            DSReturn.Data = MyDs
                            DSReturn.Status = True
                            DSReturn.StatusText = "Data Retrieved"
                        End If
                    End Using
                    Return DSReturn
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsWithStatusWarning", ex.Message)
                    Return DSReturn
                End Try
            End If
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetAllMonitorsWithStatusWarning", ex.ToString)
            Return Nothing
        Finally
            ' As in the other methods, clearing DSReturn in Finally leaves the already returned
            ' object intact.
            DSReturn = Nothing
            MyDs = Nothing
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every monitor row of one device, with its configuration and latest status columns,
    ''' wrapped in a DataSetData. Configuration columns get display aliases such as 'Enable
    ''' Threshold', while status columns keep their stored names, so callers reading by column name
    ''' must use these exact names.
    ''' </summary>
    Public Function SNMPgetAllMonitorsByDevice(ByVal Device As Long) As DataSetData
        Dim SQLString As String
        Dim MyDs As DataSet = New DataSet
        Dim DSReturn As New DataSetData
        Try
            If mDBDatabaseType = DatabaseType.MSSQL = True Then
                ' The SQL Server list also returns ValueScale and ValueScaleType, which the MySQL
                ' list leaves out, so code reading those two columns works only against SQL
                ' Server.
                SQLString = "Select " & _
                "id as 'Id', " & _
                "device as 'Device', " & _
                "oid as 'OID', " & _
                "description as 'Description', " & _
                "interval as 'Interval', " & _
                "active as 'Active', " & _
                "legend as 'Legend', " & _
                "datatype as 'Datatype', " & _
                "enablethreshold as 'Enable Threshold', " & _
                "thresholdvalue as 'Threshold Value', " & _
                "thresholdchecktype as 'Threshold Check Type', " & _
                "thresholdalarmcount as 'Threshold Alarmcount', " & _
                "enableclearthreshold as 'Enable Clear Threshold', " & _
                "clearthresholdvalue as 'Clear Threshold Value', " & _
                "alertseveritylevel as 'Alert Severity Level', " & _
                "Statusseverity, " & _
                "Statustext, " & _
                "lastvalue, " & _
                "lasttextvalue," & _
                "monitortype, " & _
                "monitoragent, " & _
                "thresholdstrvalue, " & _
                "clearthresholdstrvalue, " & _
                "ValueScale, ValueScaleType, wql, enablenotification, notificationlistid " & _
                "from snmpmonitors where device = " & Device
                Try
                    Using DBcon As New SqlConnection(mConnectionsString), _
                    DBCmd As New SqlCommand(SQLString, DBcon), _
                    DBDa As New SqlDataAdapter
                        DBcon.Open()
                        DBDa.SelectCommand = DBCmd
                        DBDa.Fill(MyDs)
                        If Not IsNothing(MyDs.Tables(0).Rows.Count) Then
                            DSReturn.Data = MyDs
                            DSReturn.Status = True
                            DSReturn.StatusText = "Data Retrieved"
                        End If
                    End Using
                    Return DSReturn
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsByDevice : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    ' A SQL Server failure returns Nothing, whereas the MySQL failure path below
                    ' returns the DSReturn object without data.
                    Return Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL = True Then
                ' interval is quoted with backticks because INTERVAL is a reserved word in MySQL.
                ' Apart from the two scale columns, the column order and aliases match the SQL
                ' Server query.
                SQLString = "Select " & _
                "id as 'Id', " & _
                "device as 'Device', " & _
                "oid as 'OID', " & _
                "description as 'Description', " & _
                "`interval` as 'Interval', " & _
                "active as 'Active', " & _
                "legend as 'Legend', " & _
                "datatype as 'Datatype', " & _
                "enablethreshold as 'Enable Threshold', " & _
                "thresholdvalue as 'Threshold Value', " & _
                "thresholdchecktype as 'Threshold Check Type', " & _
                "thresholdalarmcount as 'Threshold Alarmcount', " & _
                "enableclearthreshold as 'Enable Clear Threshold', " & _
                "clearthresholdvalue as 'Clear Threshold Value', " & _
                "alertseveritylevel as 'Alert Severity Level', " & _
                "Statusseverity, " & _
                "Statustext, " & _
                "lastvalue, " & _
                "lasttextvalue," & _
                "monitortype, " & _
                "monitoragent, " & _
                "thresholdstrvalue, " & _
                "clearthresholdstrvalue,wql, enablenotification, notificationlistid " & _
                "from snmpmonitors where device = " & Device
                Try
                    Using DBCon As New MySqlConnection(mConnectionsString), _
                    DBCmd As New MySqlCommand(SQLString, DBCon), _
                    DBDa As New MySqlDataAdapter

                        DBCon.Open()
                        DBDa.SelectCommand = DBCmd
                        DBDa.Fill(MyDs)
                        If Not IsNothing(MyDs.Tables(0).Rows.Count) Then
                            DSReturn.Data = MyDs
                            DSReturn.Status = True
                            DSReturn.StatusText = "Data Retrieved"
                        End If
                    End Using
                    Return DSReturn
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllMonitorsByDevice", ex.Message)
                    Return DSReturn
                End Try
            End If
            ' Nothing is returned when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetAllMonitorsByDevice", ex.ToString)
            Return Nothing
        Finally
            DSReturn = Nothing
            MyDs = Nothing
            SQLString = Nothing
        End Try
    End Function
#End Region
#End Region
#End Region

#End Region


End Class
