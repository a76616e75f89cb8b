Option Explicit On
Option Strict On
Imports System.Data.SqlClient
Imports mdInterface
Imports System.Xml.Serialization
Imports PelbeVel

Partial Public Class LogDB
    Implements LogDbClass
#Region "Declarations"


#End Region
#Region "Reports"


    ''' <summary>
    ''' Builds one availability summary for a single monitor over a predefined time range. It
    ''' aggregates the monitor's snmpdata samples in the database, then maps the first result row
    ''' onto an AvailabilityByMonitor. It returns Nothing when the period has no samples, when the
    ''' database type is neither MSSQL nor MYSQL, or when the MSSQL path fails.
    ''' </summary>
    Public Function getAvailabilityByMonitor(ByVal MonitorID As Integer, ByVal TimeRange As PelbeVel.PredefinedReportTime) As AvailabilityByMonitor

        ' SetPredefinedReportTime turns the TimeRange choice into concrete TimeFrom and TimeTo
        ' bounds. Those bounds feed the BETWEEN filter on timecollected in both SQL variants
        ' below.
        Dim ReportTime As New ReportTime
        'Set the ReportTime object based on the predefined ReportTime argument
        ReportTime = PelbeVel.mdSyslogFunctions.SetPredefinedReportTime(TimeRange, DateTime.MinValue)
        ' SQLString is declared outside the provider branches so the MSSQL error handler can
        ' include the exact query text in the LogDBError event.
        Dim SQLString As String = ""
        Dim Availability As AvailabilityByMonitor = Nothing
        Dim ds As DataSet = New DataSet
        Try
            ' Only one provider branch runs per call. If the MSSQL branch succeeds or fails it
            ' returns, so control reaches the MYSQL check only when the type is not MSSQL.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The inner query counts, per monitor agent and type, the samples with zero loss
                ' (Avail), the samples with full loss (Loss) and all non-null loss values (Total).
                ' The outer query turns Avail into a percentage to two decimals. For example, 100
                ' samples with 90 at 0 loss and 5 at 100 loss give 90.00, 5 and 100. The time
                ' bounds and MonitorID are placed into the text via ToString rather than bound as
                ' parameters.
                SQLString = "select convert(DECIMAL(15,2),(avail * 100.00)/ total) as 'Avail %',Loss as 'Packet Loss',	Total as 'Total Packets', MonitorType, MonitorAgent From (select sum(case when loss = 0 then 1 else 0 end) as 'Avail',sum(case when loss = 100 then 1 else 0 end) as 'Loss',count(loss) as 'Total', snmpmonitors.monitortype as 'MonitorType', snmpmonitors.monitoragent as 'MonitorAgent' from snmpdata, snmpmonitors with (NOLOCK) where snmpdata.id = snmpmonitors.id and timecollected between " & ReportTime.TimeFrom.ToString & " and " & ReportTime.TimeTo.ToString &
                    " and snmpdata.id = " & MonitorID & " group by snmpmonitors.monitoragent, snmpmonitors.monitortype) as abc "
                Try
                    ' Each call opens its own connection from mConnectionsString. The Using blocks
                    ' close it when the method returns from inside them.
                    Using m_dbConnection As New SqlConnection(mConnectionsString)
                        m_dbConnection.Open()
                        Using m_dbCmd As New SqlCommand(SQLString, m_dbConnection)
                            Using da As New SqlDataAdapter()
                                da.SelectCommand = m_dbCmd
                                ' Fill puts the result into ds.Tables(0). That table is present
                                ' even when the query returns no rows.
                                da.Fill(ds)
                                ' The GROUP BY gives no rows when the monitor has no samples in
                                ' the range, so Availability stays Nothing and Nothing is
                                ' returned.
                                If ds.Tables(0).Rows.Count > 0 Then
                                    ' Only the first row is read. If a monitor id matched several
                                    ' agent and type pairs, the other groups would be ignored.
                                    Dim dr = ds.Tables(0).Rows(0)
                                    Availability = New AvailabilityByMonitor
                                    If Not IsDBNull(dr.Item(0)) Then
                                        ' Column 0 is the computed 'Avail %' value. CDbl accepts
                                        ' the DECIMAL(15,2) result, and a NULL percentage is
                                        ' stored as 0.
                                        Availability.AvailabilityPercent = CDbl(dr.Item(0))
                                    Else
                                        Availability.AvailabilityPercent = 0
                                    End If
                                    If Not IsDBNull(dr.Item(1)) Then
                                        Availability.AvailabilityFailed = CDbl(dr.Item(1))
                                    Else
                                        Availability.AvailabilityFailed = 0
                                    End If
                                    If Not IsDBNull(dr.Item(2)) Then
                                        Availability.TotalAvailability = CDbl(dr.Item(2))
                                    Else
                                        Availability.TotalAvailability = 0
                                    End If
                                    ' Success is derived as total minus full-loss samples, so
                                    ' partial-loss samples count as successes here but not in the
                                    ' percentage. With 100 total, 90 at zero loss and 5 at full
                                    ' loss: AvailabilitySuccess is 95, while AvailabilityPercent
                                    ' is 90.
                                    Availability.AvailabilitySuccess = Availability.TotalAvailability - Availability.AvailabilityFailed
                                    If Not IsDBNull(dr.Item(3)) Then
                                        ' Monitor type and agent are stored as integers and mapped
                                        ' back to enum values through the mdSyslogFunctions
                                        ' helpers. When the column is NULL, the property is left
                                        ' at its default.
                                        Availability.MonType = PelbeVel.mdSyslogFunctions.MonitorTypeFromInt(CInt(dr.Item(3)))
                                    End If
                                    If Not IsDBNull(dr.Item(4)) Then
                                        Availability.MonAgent = mdSyslogFunctions.MonitorAgentTypeFromInt(CInt(dr.Item(4)))
                                    End If

                                    ' The caller's TimeRange and the id are copied onto the result
                                    ' so it describes itself. The id is stored as a string.
                                    Availability.TimeRange = TimeRange
                                    Availability.MonitorID = CStr(MonitorID)

                                End If
                            End Using
                        End Using
                        ' Returned inside the connection's Using, so the connection is disposed
                        ' after the value is handed back.
                        Return Availability
                    End Using
                Catch ex As Exception
                    ' The MSSQL path always raises LogDBError with the full exception text plus
                    ' the SQL, regardless of DebugDBClass, and then returns Nothing.
                    RaiseEvent LogDBError("getAvailabilityByDevice : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    Return Nothing
                Finally
                    ds = Nothing
                End Try
            End If
            ' Reached only when the type is not MSSQL. Any type other than the two handled ones
            ' skips both branches and ends at the final Return Nothing.
            If mDBDatabaseType = DatabaseType.MYSQL Then


                ' Same aggregation as the MSSQL query, but with MySQL's CONVERT(expr,
                ' DECIMAL(15,2)) argument order and without the NOLOCK hint.
                SQLString = "select convert((avail * 100.00)/ total, DECIMAL(15,2)) as 'Avail %',Loss as 'Packet Loss',	Total as 'Total Packets', MonitorType, MonitorAgent From (select sum(case when loss = 0 then 1 else 0 end) as 'Avail',sum(case when loss = 100 then 1 else 0 end) as 'Loss',count(loss) as 'Total', snmpmonitors.monitortype as 'MonitorType', snmpmonitors.monitoragent as 'MonitorAgent' from snmpdata, snmpmonitors where snmpdata.id = snmpmonitors.id  and timecollected between " & ReportTime.TimeFrom.ToString & " and " & ReportTime.TimeTo.ToString &
                " and snmpdata.id = " & MonitorID & " group by snmpmonitors.monitoragent, snmpmonitors.monitortype) as abc "


                Try

                    Using m_dbConnection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        m_dbConnection.Open()
                        Using m_dbCmd As New MySql.Data.MySqlClient.MySqlCommand(SQLString, m_dbConnection)
                            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter()
                                da.SelectCommand = m_dbCmd
                                da.Fill(ds)
                                ' The row mapping repeats the MSSQL branch column for column. A
                                ' change to the column order in either query must be made in both
                                ' the SQL and these index reads.
                                If ds.Tables(0).Rows.Count > 0 Then
                                    Dim dr = ds.Tables(0).Rows(0)
                                    Availability = New AvailabilityByMonitor
                                    If Not IsDBNull(dr.Item(0)) Then
                                        Availability.AvailabilityPercent = CDbl(dr.Item(0))
                                    Else
                                        Availability.AvailabilityPercent = 0
                                    End If
                                    If Not IsDBNull(dr.Item(1)) Then
                                        Availability.AvailabilityFailed = CDbl(dr.Item(1))
                                    Else
                                        Availability.AvailabilityFailed = 0
                                    End If
                                    If Not IsDBNull(dr.Item(2)) Then
                                        Availability.TotalAvailability = CDbl(dr.Item(2))
                                    Else
                                        Availability.TotalAvailability = 0
                                    End If
                                    Availability.AvailabilitySuccess = Availability.TotalAvailability - Availability.AvailabilityFailed
                                    If Not IsDBNull(dr.Item(3)) Then
                                        Availability.MonType = PelbeVel.mdSyslogFunctions.MonitorTypeFromInt(CInt(dr.Item(3)))
                                    End If
                                    If Not IsDBNull(dr.Item(4)) Then
                                        Availability.MonAgent = PelbeVel.mdSyslogFunctions.MonitorAgentTypeFromInt(CInt(dr.Item(4)))
                                    End If

                                    Availability.TimeRange = TimeRange
                                    Availability.MonitorID = CStr(MonitorID)

                                End If
                            End Using
                        End Using
                    End Using
                    ' Returns Nothing when no rows matched, otherwise the populated summary.
                    Return Availability
                Catch ex As Exception

                    ' On the MySQL path, the error event is raised only when DebugDBClass is True,
                    ' and only the exception message is passed.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("getAvailabilityByDevice", ex.Message)
                    End If
                    ' Availability is returned as it stood when the exception occurred. It is
                    ' Nothing if the failure came before the row mapping, or a partly filled
                    ' object if it came during it.
                    Return Availability
                Finally
                    ds = Nothing
                End Try

            End If
            Return Nothing
        Catch ex As Exception
            ' The outer handler catches failures outside the provider blocks, such as in
            ' SetPredefinedReportTime. Both paths out of it return Nothing.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("getAvailabilityByDevice ", ex.ToString)
                Return Nothing
            End If
            Return Nothing
        End Try
    End Function

    Public Function getLatestCPUData_Date(ByVal Device As String) As DateTime
    End Function
#End Region
#Region "CPU Reports"

    Public Function getFirstCPUData_Date(ByVal Device As String) As DateTime
    End Function
#End Region
#Region "Delete functions"


    Public Function DeleteCPUData_ByDatetime(ByVal Device As String, ByVal Datetime As String) As Object
    End Function
#End Region
#Region "Device Credentials"


    ''' <summary>
    ''' Inserts one credential row and reports success as a Boolean. A single parameterised INSERT
    ''' text is built once and then executed through whichever provider mDBDatabaseType selects.
    ''' True means ExecuteNonQuery completed without an exception. If neither provider matches, the
    ''' function reaches its end and returns the Boolean default, False.
    ''' </summary>
    Public Function CreateDeviceCredentials(ByVal Credential As DeviceCredential) As Boolean
        Dim SQLString As New Text.StringBuilder
        Try
            ' The column list and the @-named placeholders follow the same order as
            ' AddCredentialParameters. Both SqlClient and MySqlClient accept these @ names, which
            ' is why one text serves both branches.
            SQLString.Append("INSERT INTO credentials (CredentialID, Name, Description,CredentialType, Username, Password, EnablePassword, readCommunity, writeCommunity, ProtocolVersion, Domain, Port,Timeout, AuthProtocol, AuthPassword, PrivProtocol, PrivPassword, ContextName) ")
            SQLString.Append(" VALUES ")
            SQLString.Append("(@CredentialID, @Name, @Description, @CredentialType, @Username, @Password, @EnablePassword, ")
            SQLString.Append("@readCommunity, @writeCommunity, @ProtocolVersion, @Domain, @Port, @Timeout, @AuthProtocol, @AuthPassword, @PrivProtocol, @PrivPassword, @ContextName)")
            ' On MSSQL failure, LogDBError is raised with the SQL text, and control falls to the
            ' Return False after the Try.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using dbConnection As New SqlClient.SqlConnection(mConnectionsString)
                        dbConnection.Open()
                        Using SQLCommand As New SqlClient.SqlCommand
                            SQLCommand.Connection = dbConnection
                            SQLCommand.CommandText = SQLString.ToString
                            ' The shared helper takes a DbCommand, so the same parameter list
                            ' fills both SqlCommand and MySqlCommand.
                            AddCredentialParameters(SQLCommand, Credential)
                            SQLCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateDeviceCredentials : Writing data failed ", ex.ToString & "SQLString " & SQLString.ToString)
                End Try
                Return False
            End If
            ' A MySQL failure raises LogDBError unconditionally with just the message and returns
            ' False.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using dbConnection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbConnection.Open()
                        Using SQLCommand As New MySql.Data.MySqlClient.MySqlCommand
                            SQLCommand.Connection = dbConnection
                            SQLCommand.CommandText = SQLString.ToString
                            AddCredentialParameters(SQLCommand, Credential)
                            SQLCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateDeviceCredentials : Writing data failed ", ex.Message)
                    Return False
                End Try

            End If
        Catch ex As Exception
            ' The outer handler covers failures outside the provider blocks, such as building the
            ' SQL text. It logs only when DebugDBClass is True and always returns False.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("CreateDeviceCredentials ", ex.ToString)
            End If
            Return False
        Finally
            SQLString = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Binds every credential field to its placeholder by name. Each name must match a placeholder
    ''' in the INSERT text exactly, or the provider will report a missing parameter at execution.
    ''' </summary>
    Private Shared Sub AddCredentialParameters(ByVal Command As System.Data.Common.DbCommand, ByVal Credential As DeviceCredential)
        AddCredentialParameter(Command, "@CredentialID", Credential.ID)
        AddCredentialParameter(Command, "@Name", Credential.Name)
        AddCredentialParameter(Command, "@Description", Credential.Description)
        ' The enum is stored as its integer value. GetAllDeviceCredentials and GetDeviceCredential
        ' read it back with getDbIntItem and cast it to DeviceCredentialType.
        AddCredentialParameter(Command, "@CredentialType", CInt(Credential.CredentialType))
        AddCredentialParameter(Command, "@Username", Credential.Username)
        AddCredentialParameter(Command, "@Password", Credential.Password)
        AddCredentialParameter(Command, "@EnablePassword", Credential.EnablePassword)
        AddCredentialParameter(Command, "@readCommunity", Credential.CommunityRead)
        AddCredentialParameter(Command, "@writeCommunity", Credential.CommunityWrite)
        AddCredentialParameter(Command, "@ProtocolVersion", Credential.ProtocolVersion)
        AddCredentialParameter(Command, "@Domain", Credential.Domain)
        AddCredentialParameter(Command, "@Port", Credential.Port)
        AddCredentialParameter(Command, "@Timeout", Credential.Timeout)
        AddCredentialParameter(Command, "@AuthProtocol", Credential.AuthProtocol)
        AddCredentialParameter(Command, "@AuthPassword", Credential.AuthPassword)
        AddCredentialParameter(Command, "@PrivProtocol", Credential.PrivProtocol)
        AddCredentialParameter(Command, "@PrivPassword", Credential.PrivPassword)
        AddCredentialParameter(Command, "@ContextName", Credential.ContextName)
    End Sub

    ''' <summary>
    ''' Creates a provider-specific parameter through the command's own factory, so the parameter
    ''' type always matches the command's provider.
    ''' </summary>
    Private Shared Sub AddCredentialParameter(ByVal Command As System.Data.Common.DbCommand, ByVal Name As String, ByVal Value As Object)
        Dim Parameter As System.Data.Common.DbParameter = Command.CreateParameter()
        Parameter.ParameterName = Name
        ' A Nothing value is written as an empty string rather than a database NULL. A credential
        ' with, for example, no Domain is therefore stored as "" and reads back as "", the same as
        ' a NULL would through getDbTextItem.
        If Value Is Nothing Then
            Parameter.Value = ""
        Else
            Parameter.Value = Value
        End If
        Command.Parameters.Add(Parameter)
    End Sub

    ''' <summary>
    ''' Deletes the credential row with the given CredentialID and reports the outcome as a Boolean.
    ''' The provider choice here comes from SelectedDatabaseType, unlike the other methods, which
    ''' read mDBDatabaseType. A null or empty id returns False without touching the table. True
    ''' means the DELETE ran without error, even if no row matched.
    ''' </summary>
    Public Function DeleteDeviceCredential(ByVal CredentialID As String) As Boolean
        Dim SQLString As String
        Try
            ' The id is bound as a parameter, so the same text works for both providers.
            SQLString = "Delete from Credentials where CredentialID = @CredentialID"
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using dbConnection As New SqlConnection(mConnectionsString)
                        dbConnection.Open()
                        Using SQLCommand As New SqlCommand()
                            ' The connection is already open before this check, so an empty id
                            ' still opens and then closes a connection before returning False.
                            If Not String.IsNullOrEmpty(CredentialID) Then
                                Using SQLCDcredential As New SqlCommand(SQLString, dbConnection)
                                    SQLCDcredential.Parameters.AddWithValue("@CredentialID", CredentialID)
                                    SQLCDcredential.ExecuteNonQuery()
                                End Using

                            Else
                                Return False
                            End If
                        End Using
                        ' After an MSSQL exception, the handler raises LogDBError and execution
                        ' continues past the MYSQL check to the final Return False.
                        Return True
                    End Using

                Catch ex As Exception
                    RaiseEvent LogDBError("DeleteDeviceCredential : reading data failed ", ex.ToString)
                End Try
            End If
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using dbConnection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbConnection.Open()
                        ' The MySQL branch applies the same empty-id rule and returns False
                        ' without a query.
                        If Not String.IsNullOrEmpty(CredentialID) Then
                            Using SQLCDcredential As New MySql.Data.MySqlClient.MySqlCommand(SQLString, dbConnection)
                                SQLCDcredential.Parameters.AddWithValue("@CredentialID", CredentialID)
                                SQLCDcredential.ExecuteNonQuery()
                            End Using

                        Else
                            Return False
                        End If

                    End Using
                    ' MySQL errors are logged only when DebugDBClass is True, then fall through to
                    ' the final Return False.
                    Return True
                Catch ex As Exception
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("DeleteDeviceCredential", ex.Message)
                    End If
                End Try

            End If


        Catch ex As Exception
        Finally
            SQLString = Nothing
        End Try
        ' Reached on any handled failure, or when the selected type matches neither provider. The
        ' outer Catch swallows its exception silently.
        Return False
    End Function


    ''' <summary>
    ''' Loads every row of the Credentials table into DeviceCredential objects. An empty table
    ''' yields an empty list, while a query failure or an unknown database type yields Nothing, so
    ''' callers can tell "none stored" from "could not read".
    ''' </summary>
    Public Function GetAllDeviceCredentials() As List(Of DeviceCredential)
        Dim DS As New DataSet
        Dim SQLString As String
        Dim Credentials As New List(Of DeviceCredential)

        Try
            ' The field indices 0 to 17 used by the row mapping follow this column order.
            SQLString = "Select CredentialID, Name, Description, CredentialType, Username, Password, EnablePassword, readCommunity, writeCommunity, ProtocolVersion, Domain, Port, Timeout, AuthProtocol, AuthPassword, PrivProtocol, PrivPassword, ContextName from Credentials"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using dbConnection As New SqlConnection(mConnectionsString)
                        dbConnection.Open()
                        Using dbCmd As New SqlCommand(SQLString, dbConnection)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = dbCmd
                                da.Fill(DS)
                                ' The loop creates one credential per row, so with no rows the
                                ' list stays empty and is still returned.
                                If Not IsNothing(DS.Tables(0).Rows.Count) Then
                                    For Each Row As DataRow In DS.Tables(0).Rows
                                        Dim Cred As New DeviceCredential
                                        ' getDbTextItem and getDbIntItem turn NULLs into "" and 0,
                                        ' so every field of the returned objects is set even for
                                        ' sparse rows.
                                        Cred.ID = getDbTextItem(Row, 0)
                                        Cred.Name = getDbTextItem(Row, 1)
                                        Cred.Description = getDbTextItem(Row, 2)
                                        ' An integer that is not a defined DeviceCredentialType
                                        ' member is still cast without error and kept as that raw
                                        ' value.
                                        Cred.CredentialType = CType(getDbIntItem(Row, 3), DeviceCredentialType)
                                        Cred.Username = getDbTextItem(Row, 4)
                                        Cred.Password = getDbTextItem(Row, 5)
                                        Cred.EnablePassword = getDbTextItem(Row, 6)
                                        Cred.CommunityRead = getDbTextItem(Row, 7)
                                        Cred.CommunityWrite = getDbTextItem(Row, 8)
                                        Cred.ProtocolVersion = getDbIntItem(Row, 9)
                                        Cred.Domain = getDbTextItem(Row, 10)
                                        Cred.Port = getDbIntItem(Row, 11)
                                        Cred.Timeout = getDbIntItem(Row, 12)
                                        Cred.AuthProtocol = getDbTextItem(Row, 13)
                                        Cred.AuthPassword = getDbTextItem(Row, 14)
                                        Cred.PrivProtocol = getDbTextItem(Row, 15)
                                        Cred.PrivPassword = getDbTextItem(Row, 16)
                                        Cred.ContextName = getDbTextItem(Row, 17)
                                        Credentials.Add(Cred)
                                    Next
                                End If
                            End Using
                        End Using
                        ' The Return captures the list reference before the Finally blocks run, so
                        ' clearing DS and Credentials afterwards does not empty what the caller
                        ' receives.
                        Return Credentials

                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllDeviceCredentials : reading data failed ", ex.ToString)
                    ' MSSQL read failures always raise LogDBError with full exception text and
                    ' return Nothing.
                    Return Nothing
                Finally
                    DS = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using dbConnection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbConnection.Open()
                        Using dbCmd As New MySql.Data.MySqlClient.MySqlCommand(SQLString, dbConnection)
                            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter
                                da.SelectCommand = dbCmd
                                da.Fill(DS)
                                ' The MySQL mapping duplicates the MSSQL one field for field, so a
                                ' new column must be added in the SELECT and in both loops.
                                If Not IsNothing(DS.Tables(0).Rows.Count) Then
                                    For Each Row As DataRow In DS.Tables(0).Rows
                                        Dim Cred As New DeviceCredential
                                        Cred.ID = getDbTextItem(Row, 0)
                                        Cred.Name = getDbTextItem(Row, 1)
                                        Cred.Description = getDbTextItem(Row, 2)
                                        Cred.CredentialType = CType(getDbIntItem(Row, 3), DeviceCredentialType)
                                        Cred.Username = getDbTextItem(Row, 4)
                                        Cred.Password = getDbTextItem(Row, 5)
                                        Cred.EnablePassword = getDbTextItem(Row, 6)
                                        Cred.CommunityRead = getDbTextItem(Row, 7)
                                        Cred.CommunityWrite = getDbTextItem(Row, 8)
                                        Cred.ProtocolVersion = getDbIntItem(Row, 9)
                                        Cred.Domain = getDbTextItem(Row, 10)
                                        Cred.Port = getDbIntItem(Row, 11)
                                        Cred.Timeout = getDbIntItem(Row, 12)
                                        Cred.AuthProtocol = getDbTextItem(Row, 13)
                                        Cred.AuthPassword = getDbTextItem(Row, 14)
                                        Cred.PrivProtocol = getDbTextItem(Row, 15)
                                        Cred.PrivPassword = getDbTextItem(Row, 16)
                                        Cred.ContextName = getDbTextItem(Row, 17)
                                        Credentials.Add(Cred)
                                    Next
                                End If
                            End Using
                        End Using
                        Return Credentials
                    End Using
                Catch ex As Exception
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("GetAllDeviceCredentials", ex.Message)
                    End If
                    ' MySQL failures are logged only when DebugDBClass is True. They return
                    ' Nothing, the same as the MSSQL path.
                    Return Nothing
                Finally
                    DS = Nothing
                End Try
            End If
            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            ' Runs after the return value has been taken, so it only drops the local reference.
            Credentials = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads one column as text by position, returning "" for DBNull and for any exception such as
    ''' an index beyond the row's columns. For example, a NULL Description and a missing column 20
    ''' both give "".
    ''' </summary>
    Public Function getDbTextItem(ByVal Row As DataRow, ByVal Item As Integer) As String
        Try
            If Not IsDBNull(Row.Item(Item)) Then
                Return Row.Item(Item).ToString
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Reads one column as an Integer by position, returning 0 for DBNull or when reading or
    ''' converting throws. A stored 0 and a NULL are therefore indistinguishable to callers.
    ''' </summary>
    Public Function getDbIntItem(ByVal Row As DataRow, ByVal Item As Integer) As Integer
        Try
            If Not IsDBNull(Row.Item(Item)) Then
                ' CInt converts numeric and numeric-string values. For example, a stored "443"
                ' gives 443, and a decimal 2.5 rounds to even, giving 2.
                Return CInt(Row.Item(Item))
            End If
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Fetches one credential by id. It returns Nothing when no row matches, on failure, or when
    ''' the database type is neither provider. The two providers apply different match rules: MSSQL
    ''' accepts exactly one row, MySQL takes the first of any rows.
    ''' </summary>
    Public Function GetDeviceCredential(ByVal DeviceCredentialId As String) As DeviceCredential
        Dim SQLString As String
        Dim DS As New DataSet
        Dim Cred As New DeviceCredential
        Try
            SQLString = "Select CredentialID, Name, Description, CredentialType, Username, Password, EnablePassword, readCommunity, writeCommunity, ProtocolVersion, Domain, Port, Timeout, AuthProtocol, AuthPassword, PrivProtocol, PrivPassword, ContextName from Credentials where CredentialID = @CredentialID"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using dbConnection As New SqlConnection(mConnectionsString)
                        dbConnection.Open()
                        Using dbCmd As New SqlCommand(SQLString, dbConnection)
                            ' If() substitutes "" for a Nothing id, so the parameter always
                            ' carries a value. The query then simply finds no row for that id.
                            dbCmd.Parameters.AddWithValue("@CredentialID", If(DeviceCredentialId, ""))
                            Using da As New SqlDataAdapter
                                da.SelectCommand = dbCmd
                                da.Fill(DS)
                                ' On MSSQL, two rows sharing an id count as not found and return
                                ' Nothing, just like zero rows.
                                If DS.Tables(0).Rows.Count = 1 Then
                                    Dim Row As DataRow = DS.Tables(0).Rows(0)
                                    Cred.ID = getDbTextItem(Row, 0)
                                    Cred.Name = getDbTextItem(Row, 1)
                                    Cred.Description = getDbTextItem(Row, 2)
                                    Cred.CredentialType = CType(getDbIntItem(Row, 3), DeviceCredentialType)
                                    Cred.Username = getDbTextItem(Row, 4)
                                    Cred.Password = getDbTextItem(Row, 5)
                                    Cred.EnablePassword = getDbTextItem(Row, 6)
                                    Cred.CommunityRead = getDbTextItem(Row, 7)
                                    Cred.CommunityWrite = getDbTextItem(Row, 8)
                                    Cred.ProtocolVersion = getDbIntItem(Row, 9)
                                    Cred.Domain = getDbTextItem(Row, 10)
                                    Cred.Port = getDbIntItem(Row, 11)
                                    Cred.Timeout = getDbIntItem(Row, 12)
                                    Cred.AuthProtocol = getDbTextItem(Row, 13)
                                    Cred.AuthPassword = getDbTextItem(Row, 14)
                                    Cred.PrivProtocol = getDbTextItem(Row, 15)
                                    Cred.PrivPassword = getDbTextItem(Row, 16)
                                    Cred.ContextName = getDbTextItem(Row, 17)

                                Else

                                    Return Nothing
                                End If
                            End Using
                        End Using
                        ' Cred is returned before the Finally clears the local variable. The
                        ' caller still receives the populated object.
                        Return Cred
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("GetDeviceCredential : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' These assignments only release local references. They run after any Return
                    ' value has already been captured.
                    Cred = Nothing
                    DS = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using dbConnection As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        dbConnection.Open()
                        Using dbCmd As New MySql.Data.MySqlClient.MySqlCommand(SQLString, dbConnection)
                            dbCmd.Parameters.AddWithValue("@CredentialID", If(DeviceCredentialId, ""))
                            Using da As New MySql.Data.MySqlClient.MySqlDataAdapter
                                da.SelectCommand = dbCmd
                                da.Fill(DS)
                                ' On MySQL, any number of matches is accepted and only the first
                                ' row is mapped.
                                If DS.Tables(0).Rows.Count > 0 Then
                                    Dim Row As DataRow = DS.Tables(0).Rows(0)
                                    Cred.ID = getDbTextItem(Row, 0)
                                    Cred.Name = getDbTextItem(Row, 1)
                                    Cred.Description = getDbTextItem(Row, 2)
                                    Cred.CredentialType = CType(getDbIntItem(Row, 3), DeviceCredentialType)
                                    Cred.Username = getDbTextItem(Row, 4)
                                    Cred.Password = getDbTextItem(Row, 5)
                                    Cred.EnablePassword = getDbTextItem(Row, 6)
                                    Cred.CommunityRead = getDbTextItem(Row, 7)
                                    Cred.CommunityWrite = getDbTextItem(Row, 8)
                                    Cred.ProtocolVersion = getDbIntItem(Row, 9)
                                    Cred.Domain = getDbTextItem(Row, 10)
                                    Cred.Port = getDbIntItem(Row, 11)
                                    Cred.Timeout = getDbIntItem(Row, 12)
                                    Cred.AuthProtocol = getDbTextItem(Row, 13)
                                    Cred.AuthPassword = getDbTextItem(Row, 14)
                                    Cred.PrivProtocol = getDbTextItem(Row, 15)
                                    Cred.PrivPassword = getDbTextItem(Row, 16)
                                    Cred.ContextName = getDbTextItem(Row, 17)
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                        Return Cred
                    End Using
                Catch ex As Exception
                    ' MySQL failures are logged only when DebugDBClass is True, and the method
                    ' returns Nothing.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("GetDeviceCredential", ex.Message)
                    End If
                    Return Nothing
                Finally
                    Cred = Nothing
                    DS = Nothing
                End Try

            End If
            ' Reached when the database type matches neither branch. The outer Catch also returns
            ' Nothing without logging.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region
End Class
