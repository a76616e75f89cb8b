' Runs SQL queries against either SQL Server or MySQL, chosen by the configured database type, and
' packs the rows, a total row count, page figures, the SQL text and timings into a DataSetData.
' RetrieveDataset sends each call to one of two paths. RetrieveDatasetMSSql builds a fresh
' connection from the Connectionstring field that DBConnectionString fills. RetrieveDatasetMySql
' opens the shared SyslogMySQLConnection field through DBConnect and closes it when done. Both
' paths derive a count query from the select unless the caller supplies one or passes NOCOUNT,
' then fill only the requested page, and they report errors and connection status through the
' dbError event instead of throwing.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports PelbeVel
Imports MySql.Data.MySqlClient
Imports System.Text.RegularExpressions
Public Class getDataSQLModule
    ''' <summary>
    ''' When True, both RetrieveDatasetMSSql and RetrieveDatasetMySql return Nothing without
    ''' touching the database; it is public and only read here, so callers control it.
    ''' </summary>
    Public SyslogSQLConnectionState As Boolean

    ''' <summary>
    ''' Opened only by DBConnect_MSSql; RetrieveDatasetMSSql does not use it and opens its own
    ''' connection from Connectionstring instead.
    ''' </summary>
    Dim SyslogSQLConnection As SqlConnection
    Dim SyslogODBCConnection As OdbcConnection
    ''' <summary>
    ''' Shared by DBConnect and RetrieveDatasetMySql: DBConnect creates it when Nothing or reopens
    ''' it when closed or broken, and a completed query closes it and resets it to Nothing.
    ''' </summary>
    Dim SyslogMySQLConnection As MySqlConnection
    Dim SyslogSQLCommand As SqlCommand
    Dim SyslogMySQLCommand As MySqlCommand
    Dim SyslogCreateMysqlCommand As MySqlCommand
    ''' <summary>
    ''' Filled by DBConnectionString and read by RetrieveDatasetMSSql to build its per-call
    ''' SqlConnection.
    ''' </summary>
    Dim Connectionstring As String
    Dim QueryStartTime As Long
    Dim QueryStopTime As Long
    Dim QueryDateTime As String

    ''' <summary>
    ''' Raised for failures and also for status notices such as a new or recreated MySQL connection,
    ''' so handlers should not treat every message as an error.
    ''' </summary>
    Public Event dbError(ByVal [SubRoutine] As String, ByVal Message As String)

    ''' <summary>
    ''' Opens a SQL Server connection into SyslogSQLConnection, replacing any previous object;
    ''' returns False and raises dbError when Open throws.
    ''' </summary>
    Public Function DBConnect_MSSql(Username As String, Password As String, Hostname As String, DSNName As String) As Boolean
        Try

            SyslogSQLConnection = New SqlConnection
            ' A timeout equal to Nothing, the default of its type, is replaced with 300 and
            ' written back to the shared configuration, so later callers see 300 too.
            If mdConfig.ServerConfiguration.DSN_ConnectionTimeout = Nothing Then mdConfig.ServerConfiguration.DSN_ConnectionTimeout = 300
            SyslogSQLConnection.ConnectionString = "user id=" & Username & ";password=" & Password & ";initial catalog=" & DSNName & ";data source=" & Hostname & ";Connect Timeout=" & mdConfig.ServerConfiguration.DSN_ConnectionTimeout
            SyslogSQLConnection.Open()
            Return True
        Catch ex As Exception
            RaiseEvent dbError("getDataSQLModule - DBConnect_MSSql", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensures SyslogMySQLConnection is open and returns True when it opened it. If the field
    ''' already holds an open connection, neither state branch runs and the function returns False.
    ''' It also returns False when the first Open fails, because that inner catch reports the
    ''' failure without returning.
    ''' </summary>
    Public Function DBConnect(Username As String, Password As String, Hostname As String, DSNName As String) As Boolean
        Try
            If mdConfig.ServerConfiguration.DSN_ConnectionTimeout = Nothing Then mdConfig.ServerConfiguration.DSN_ConnectionTimeout = 300
            If IsNothing(SyslogMySQLConnection) Then
                Dim connectionString1 As String
                connectionString1 = "user id=" & Username & ";password=" & Password & ";initial catalog=" & DSNName & ";data source=" & Hostname & ";Connect Timeout=" & mdConfig.ServerConfiguration.DSN_ConnectionTimeout & ";Protocol=tcp;Pooling=true;Max Pool Size=100;Allow Batch=false;"

                Try
                    SyslogMySQLConnection = New MySqlConnection
                    ' An empty host name is only reported; the connection is still attempted and
                    ' its Open failure lands in the catch below.
                    If Hostname = "" Then RaiseEvent dbError("getDataSQLModule - DBConnect", "No Hostname applied")
                    SyslogMySQLConnection.ConnectionString = connectionString1
                    SyslogMySQLConnection.Open()
                    RaiseEvent dbError("getDataSQLModule - DBConnect", "New Data connection")
                    Return True
                Catch ex As Exception

                    RaiseEvent dbError("getDataSQLModule - DBConnect", "Data Connection failed to open ")
                    ' Logs the connection string with the password segment masked; Replace matches
                    ' the exact ';password=<value>;' text built above, so every other setting
                    ' stays visible.
                    RaiseEvent dbError("getDataSQLModule - DBConnect", Replace(connectionString1, ";password=" & Password & ";", ";password=*****;"))
                    RaiseEvent dbError("getDataSQLModule - DBConnect", ex.Message)
                End Try
            Else
                ' A closed connection object is reused with a rebuilt string that adds Connection
                ' Lifetime = 0 and drops the Protocol setting used for a new object. The catch in
                ' RetrieveDatasetMySql leaves the object closed but not Nothing, which leads here
                ' on the next call.
                If SyslogMySQLConnection.State = ConnectionState.Closed Then
                    RaiseEvent dbError("getDataSQLModule - DBConnect", "Data Connection Closed Creating new")
                    SyslogMySQLConnection.ConnectionString = "user id=" & Username & ";password=" & Password & ";initial catalog=" & DSNName & ";data source=" & Hostname & ";Connection Lifetime = 0; Connect Timeout=" & mdConfig.ServerConfiguration.DSN_ConnectionTimeout & "; Pooling=true; Max Pool Size=100;Allow Batch = false;"
                    SyslogMySQLConnection.Open()
                    Return True
                ElseIf SyslogMySQLConnection.State = ConnectionState.Broken Then
                    RaiseEvent dbError("getDataSQLModule - DBConnect", "Data Connection Broken Creating new")
                    SyslogMySQLConnection.Close()
                    SyslogMySQLConnection.ConnectionString = "user id=" & Username & ";password=" & Password & ";initial catalog=" & DSNName & ";data source=" & Hostname & ";Connection Lifetime = 0; Connect Timeout=" & mdConfig.ServerConfiguration.DSN_ConnectionTimeout & "; Pooling=true; Max Pool Size=100;Allow Batch = false;"
                    SyslogMySQLConnection.Open()
                    Return True
                End If
            End If
        Catch ex As Exception
            RaiseEvent dbError("getDataSQLModule - DBConnect", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only builds the SQL Server connection string into the Connectionstring field; it declares no
    ''' return type and returns nothing meaningful, so RetrieveDatasetMSSql reads the field
    ''' afterwards.
    ''' </summary>
    Public Function DBConnectionString(Username As String, Password As String, Hostname As String, DSNName As String)
        Try
            If mdConfig.ServerConfiguration.DSN_ConnectionTimeout = Nothing Then mdConfig.ServerConfiguration.DSN_ConnectionTimeout = 300
            Connectionstring = "user id=" & Username & ";password=" & Password & ";initial catalog=" & DSNName & ";data source=" & Hostname & ";Connect Timeout=" & mdConfig.ServerConfiguration.DSN_ConnectionTimeout & ";Pooling=true;Max Pool Size=100;"
        Catch ex As Exception
            RaiseEvent dbError("Error in DBConnectionString", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Opens SyslogODBCConnection with a fixed driver connection string instead of the configured
    ''' credentials; any failure returns False without raising dbError.
    ''' </summary>
    Public Function DBConnectODBCSQL() As Boolean
        Try
            Dim ODBC_ConnectionString As String = "DRIVER={MySQL ODBC 3.51 Driver}; " &
                                        "SERVER=localhost; " &
                                        "DATABASE=logging2004; " &
                                        "UID=root; " &
                                        "PASSWORD=; " &
                                        "OPTION=3;"

            SyslogODBCConnection = New OdbcConnection(ODBC_ConnectionString)
            SyslogODBCConnection.Open()
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Dispatches on the configured database type. The SQL Server path ignores DataSetTableName and
    ''' SQLCreateString, so its paged table is always named eventlog. Any other database type
    ''' returns Nothing.
    ''' </summary>
    Public Function RetrieveDataset(ByVal SqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "", Optional ByVal DataSetTableName As String = "", Optional ByVal SQLCreateString As String = "") As DataSetData
        Try

            If mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MSSql Then
                Return RetrieveDatasetMSSql(SqlString, Page, PageSize, SQLCountString)
            ElseIf mdConfig.ServerConfiguration.DSN_DatabaseType = DatabaseType.MySQL Then
                Return RetrieveDatasetMySql(SqlString, Page, PageSize, SQLCountString, DataSetTableName, SQLCreateString)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            RaiseEvent dbError("getDataSQLModule - RetrieveDataset", ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when SyslogSQLConnectionState is True or when the outer catch runs.
    ''' Otherwise it returns a DataSetData whose Status is True with data or False with the error
    ''' text. When the statement yields no table, the DataSetData keeps its default values.
    ''' </summary>
    Public Function RetrieveDatasetMSSql(ByVal SqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "") As DataSetData
        Try
            Dim resultData = New DataSetData
            Dim QueryString As String

            If SyslogSQLConnectionState = False Then

                Try

                    QueryStartTime = datimeFunctions.DateToUtc(DateTime.Now.Month, Date.Now.Day, Date.Now.ToShortTimeString, DateTime.Now.Year)

                    ' The measured time covers building the connection string, opening, counting
                    ' and filling.
                    Dim queryTime As Stopwatch = New Stopwatch()
                    queryTime.Start()

                    ' DSN_Name is passed as the host (data source) and DSN_DatabaseName as the
                    ' catalog.
                    Me.DBConnectionString(mdConfig.ServerConfiguration.DSN_Username, mdConfig.ServerConfiguration.DSN_Password, mdConfig.ServerConfiguration.DSN_Name, mdConfig.ServerConfiguration.DSN_DatabaseName)

                    ' The original text is kept for the result because SqlString is rewritten into
                    ' the count query below.
                    QueryString = SqlString
                    Using cnn As New SqlConnection(Connectionstring)
                        cnn.Open()

                        ' The command takes the text of SqlString now, so rewriting SqlString for
                        ' counting later leaves the query that Fill runs unchanged.
                        Using SqlCmd As New SqlCommand(SqlString, cnn)
                            Using adapter As New SqlDataAdapter

                                adapter.SelectCommand = SqlCmd
                                adapter.SelectCommand.CommandTimeout = mdConfig.ServerConfiguration.DSN_CommandTimeout
                                ' NOCOUNT skips counting, an empty string asks for a count derived
                                ' from the select, and any other text is used as the count query
                                ' itself.
                                If SQLCountString = "NOCOUNT" Then

                                ElseIf SQLCountString = "" Then
                                    ' A union cannot be trimmed at its first FROM, so the whole
                                    ' statement is counted as a derived table; 'select a from t1
                                    ' union select a from t2' becomes 'select count(*) from
                                    ' (select a from t1 union select a from t2) as x'.
                                    If InStr(UCase(SqlString), "UNION ") > 0 Then
                                        SqlString = "select count(*) from (" & SqlString & ") as x"
                                    Else
                                        ' Everything before the first FROM is replaced with SELECT
                                        ' Count(*), then the text is cut at the first ORDER BY, and
                                        ' a GROUP BY query is counted as a derived table. For example, "SELECT id FROM
                                        ' log WHERE x=1 ORDER BY id" becomes "SELECT Count(*) FROM
                                        ' log WHERE x=1 ". FROM is matched as a whole word; ORDER BY
                                        ' and GROUP BY are case-insensitive substrings, so their first
                                        ' occurrence anywhere in the text is used.
                                        If Regex.IsMatch(SqlString, "\bFROM\b", RegexOptions.IgnoreCase) Then
                                            ' Match.Index is zero-based, so adding 1 gives the
                                            ' one-based position used with Right; for 'SELECT id
                                            ' FROM log' the index is 10, fromstring is 11, and
                                            ' Right keeps the last 8 characters, 'FROM log'.
                                            Dim fromstring As Integer = Regex.Match(SqlString, "\bFROM\b", RegexOptions.IgnoreCase).Index + 1
                                            If fromstring > 0 Then
                                                SqlString = "SELECT Count(*) " & Microsoft.VisualBasic.Right(SqlString, Microsoft.VisualBasic.Len(SqlString) - (fromstring - 1))
                                            End If
                                        End If
                                        If InStr(UCase(SqlString), "ORDER BY") > 0 Then
                                            Dim fromstring As Integer = InStr(UCase(SqlString), "ORDER BY")
                                            If fromstring > 0 Then
                                                SqlString = Microsoft.VisualBasic.Left(SqlString, fromstring - 1)
                                            End If
                                        End If
                                        ' A grouped query is wrapped so the count covers the groups
                                        ' and comes back as a single scalar.
                                        If InStr(UCase(SqlString), "GROUP BY") > 0 Then
                                            Dim fromstring As Integer = InStr(UCase(SqlString), "GROUP BY")
                                            If fromstring > 0 Then
                                                ' For 'SELECT host FROM log GROUP BY host ORDER BY
                                                ' host' the steps above give 'SELECT Count(*) FROM
                                                ' log GROUP BY host ', and this line yields 'select
                                                ' count(*) from (SELECT 1 AS n FROM log GROUP BY
                                                ' host ) as x', counting one row per group.
                                                SqlString = "select count(*) from (" & Replace(SqlString, "SELECT Count(*) ", "SELECT 1 AS n ", 1, 1) & ") as x"
                                            End If
                                        End If
                                    End If
                                Else
                                    SqlString = SQLCountString
                                End If
                                Dim rowsCount As Long = 0
                                If SQLCountString = "NOCOUNT" Then

                                Else
                                    ' An empty count text gives a total of zero instead of running
                                    ' an empty command. When the select had no FROM, the unchanged
                                    ' select runs here and its first value is taken as the count.
                                    If Not String.IsNullOrEmpty(SqlString) Then
                                        Using command As New SqlCommand(SqlString, cnn)
                                            command.CommandTimeout = mdConfig.ServerConfiguration.DSN_CommandTimeout
                                            ' ExecuteScalar returns the first column of the first
                                            ' row, converted to Long on assignment.
                                            rowsCount = command.ExecuteScalar
                                        End Using
                                    Else
                                        rowsCount = 0
                                    End If
                                End If
                                Dim pageCOunt As Long = 0
                                Dim syslogEventlogdataset As New DataSet("syslogdataset")
                                Dim start As Integer = 0
                                '-- Run pagination here.
                                Dim affectedRows As Integer = 0
                                ' Page is zero-based: with 45 rows and PageSize 20, pageCOunt is
                                ' Ceiling(2.25) = 3, and Page 2 starts at row 40, returning rows
                                ' 40 to 44.
                                If (PageSize > 0) Then
                                    pageCOunt = Math.Ceiling(rowsCount / PageSize)
                                    If (Page > 0) Then
                                        start = Page * PageSize
                                    Else
                                        start = 0
                                    End If

                                    ' This Fill overload reads and skips start rows before keeping
                                    ' up to PageSize, so the full select still runs on the server;
                                    ' the table is named eventlog.
                                    affectedRows = adapter.Fill(syslogEventlogdataset, start, PageSize, "eventlog")
                                Else
                                    ' Without paging the whole result is loaded under the
                                    ' adapter's default table name, and pageCOunt stays 0.
                                    affectedRows = adapter.Fill(syslogEventlogdataset)
                                End If
                                ' A statement that returns no result set leaves no table, and the
                                ' returned object then keeps its default field values.
                                If syslogEventlogdataset.Tables.Count > 0 Then
                                    resultData.Data = syslogEventlogdataset
                                    resultData.Status = True
                                    resultData.StatusText = "Data Received"
                                    resultData.TotalRecords = rowsCount
                                    ' TotalPages holds the last zero-based page index, 2 in the
                                    ' 45-row example; it is -1 when PageSize is 0 or the count is
                                    ' zero.
                                    resultData.TotalPages = pageCOunt - 1
                                    resultData.SqlString = QueryString
                                    ' This is the caller's argument, not the derived count text.
                                    resultData.SqlCountString = SQLCountString
                                    queryTime.Stop()
                                    QueryStopTime = datimeFunctions.DateToUtc(DateTime.Now.Month, Now.Day, Now.ToShortTimeString, DateTime.Now.Year)
                                    resultData.QueryTimeElapsed = queryTime.ElapsedMilliseconds
                                    resultData.QueryDateTime = DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString

                                    Return resultData
                                Else

                                    Return resultData
                                End If

                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The SqlString logged here may already be the derived count text when the
                    ' failure came after the rewrite.
                    RaiseEvent dbError("getDataSQLModule - RetrieveDatasetMSSql", ex.ToString)
                    RaiseEvent dbError("getDataSQLModule - RetrieveDatasetMSSql", SqlString)
                    resultData.Data = Nothing
                    resultData.Status = False
                    resultData.StatusText = ex.Message
                    Return resultData
                Finally
                    ' Clearing the locals does not affect the return value, which was taken from
                    ' resultData before Finally runs.
                    QueryString = Nothing
                    resultData = Nothing
                End Try
            Else
                Return Nothing
            End If
        Catch ex As Exception
            RaiseEvent dbError("getDataSQLModule - RetrieveDataset End MSSql", ex.ToString)
            RaiseEvent dbError("getDataSQLModule - RetrieveDataset End MSSql", SqlString)
            SqlString = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the optional SQLCreateString, a count query and the select on the shared MySQL
    ''' connection opened by DBConnect. It then closes that connection and sets the field to
    ''' Nothing, so the next call creates a new connection object. Returns Nothing when
    ''' SyslogSQLConnectionState is True, when DBConnect returns False, or when the outer catch
    ''' runs.
    ''' </summary>
    Public Function RetrieveDatasetMySql(ByVal SqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "", Optional ByVal DatasetTableName As String = "", Optional ByVal SQLCreateString As String = "") As DataSetData
        Try
            Dim resultData = New DataSetData
            QueryStartTime = datimeFunctions.DateToUtc(DateTime.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, DateTime.Now.Year)
            ' The measured time here also covers the DBConnect call and the SQLCreateString
            ' statement.
            Dim queryTime As Stopwatch = Stopwatch.StartNew()
            Dim selectString As String
            Dim QueryString As String
            Dim rowsCount As Long
            If SyslogSQLConnectionState = False Then

                Try

                    If (DBConnect(mdConfig.ServerConfiguration.DSN_Username, mdConfig.ServerConfiguration.DSN_Password, mdConfig.ServerConfiguration.DSN_Name, mdConfig.ServerConfiguration.DSN_DatabaseName)) Then
                        ' selectString keeps the untouched select for the GROUP BY count and for
                        ' the reported SQL text.
                        selectString = SqlString
                        QueryString = SQLCreateString
                        ' The create text runs first on the same connection, so whatever it sets
                        ' up there is in place for the count and the select; its affected-row
                        ' count is not used.
                        If Not SQLCreateString = "" Then
                            SyslogCreateMysqlCommand = New MySqlCommand(SQLCreateString, SyslogMySQLConnection)
                            Dim dataTable As Integer = SyslogCreateMysqlCommand.ExecuteNonQuery
                        End If
                        ' Built before the count rewrite, so it keeps the original select text.
                        SyslogMySQLCommand = New MySqlCommand(SqlString, SyslogMySQLConnection)

                        Dim mySQLAdapter As New MySqlDataAdapter
                        mySQLAdapter.SelectCommand = SyslogMySQLCommand
                        If SQLCountString = "NOCOUNT" Then
                        ElseIf SQLCountString = "" Then
                            ' Same derivation as the SQL Server path, except that GROUP BY wraps
                            ' selectString instead of the trimmed text.
                            If InStr(UCase(SqlString), "UNION ") > 0 Then
                                SqlString = "select count(*) from (" & SqlString & ") as x"
                            Else
                                If Regex.IsMatch(SqlString, "\bFROM\b", RegexOptions.IgnoreCase) Then
                                    Dim fromstring As Integer = Regex.Match(SqlString, "\bFROM\b", RegexOptions.IgnoreCase).Index + 1
                                    If fromstring > 0 Then
                                        SqlString = "SELECT Count(*) " & Microsoft.VisualBasic.Right(SqlString, Microsoft.VisualBasic.Len(SqlString) - (fromstring - 1))
                                    End If
                                End If
                                If InStr(UCase(SqlString), "ORDER BY") > 0 Then
                                    Dim fromstring As Integer = InStr(UCase(SqlString), "ORDER BY")
                                    If fromstring > 0 Then
                                        SqlString = Microsoft.VisualBasic.Left(SqlString, fromstring - 1)
                                    End If
                                End If
                                ' A grouped query is counted as a derived table of the select as
                                ' given, so the count covers the groups and aliases in GROUP BY stay valid.
                                If InStr(UCase(SqlString), "GROUP BY") > 0 Then
                                    Dim fromstring As Integer = InStr(UCase(SqlString), "GROUP BY")
                                    If fromstring > 0 Then
                                        SqlString = "select count(*) from (" & selectString & ") as x"
                                    End If
                                End If
                            End If
                        Else
                            SqlString = SQLCountString
                        End If
                        Dim sqlCommand As MySqlCommand = Nothing
                        If SQLCountString = "NOCOUNT" Then
                        Else
                            sqlCommand = New MySqlCommand(SqlString, SyslogMySQLConnection)
                            ' With NOCOUNT this line is skipped and rowsCount keeps its default of
                            ' 0, so a paged call reports TotalPages -1.
                            rowsCount = sqlCommand.ExecuteScalar
                        End If

                        Dim pageCOunt As Long = 0
                        Dim syslogEventlogdataset As New DataSet("syslogdataset")

                        '-- Run pagination here.
                        Dim affectedRows As Integer
                        If (PageSize > 0) Then
                            pageCOunt = Math.Ceiling(rowsCount / PageSize)
                            Dim start As Integer = 0

                            If (Page > 0) Then
                                start = Page * PageSize
                            Else
                                start = 0
                            End If

                            ' A caller-supplied table name is used only for paged fills; unpaged
                            ' fills keep the adapter's default name.
                            If Not DatasetTableName = "" Then
                                affectedRows = mySQLAdapter.Fill(syslogEventlogdataset, start, PageSize, DatasetTableName)
                            Else
                                affectedRows = mySQLAdapter.Fill(syslogEventlogdataset, start, PageSize, "eventlog")
                            End If

                        Else
                            affectedRows = mySQLAdapter.Fill(syslogEventlogdataset)
                        End If

                        If syslogEventlogdataset.Tables.Count > 0 Then
                            resultData.Data = syslogEventlogdataset
                            resultData.Status = True
                            resultData.StatusText = "Data Received"
                            resultData.TotalRecords = rowsCount
                            resultData.TotalPages = pageCOunt - 1
                            ' The reported SQL is the create text, a blank line, then the original
                            ' select; with no create text it starts with the two line breaks.
                            resultData.SqlString = QueryString & vbNewLine & vbNewLine & selectString
                            QueryStopTime = datimeFunctions.DateToUtc(DateTime.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, DateTime.Now.Year)
                            ' Like the SQL Server path, this uses a Stopwatch in milliseconds.
                            resultData.QueryTimeElapsed = queryTime.ElapsedMilliseconds
                            resultData.QueryDateTime = DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString
                            ' sqlCommand, the adapter's command and SyslogMySQLCommand all hold
                            ' this same connection, so the Close calls after this one find it
                            ' already closed.
                            SyslogMySQLConnection.Close()
                            If SQLCountString = "NOCOUNT" Then
                            Else
                                sqlCommand.Connection.Close()
                            End If

                            mySQLAdapter.SelectCommand.Connection.Close()
                            SyslogMySQLCommand.Connection.Close()
                            ' Resetting the field makes the next DBConnect build a fresh
                            ' connection instead of taking its Closed or Broken branch.
                            SyslogMySQLConnection = Nothing
                            Return resultData
                        Else
                            syslogEventlogdataset.Clear()
                            syslogEventlogdataset = Nothing
                            SyslogMySQLConnection.Close()
                            ' The field is cleared before the later Close calls, which still reach
                            ' the connection through the command objects.
                            SyslogMySQLConnection = Nothing
                            If SQLCountString = "NOCOUNT" Then
                            Else
                                sqlCommand.Connection.Close()
                            End If

                            mySQLAdapter.SelectCommand.Connection.Close()
                            SyslogMySQLCommand.Connection.Close()
                            Return resultData
                        End If
                    End If
                Catch ex As Exception
                    RaiseEvent dbError("getDataSQLModule - RetrieveDatasetMySql", ex.Message)
                    RaiseEvent dbError("getDataSQLModule - RetrieveDatasetMySql sqlstring ", SqlString)
                    RaiseEvent dbError("getDataSQLModule - RetrieveDatasetMySql createstring ", SQLCreateString)
                    resultData.Data = Nothing
                    resultData.Status = False
                    resultData.StatusText = ex.Message
                    If Not IsNothing(SyslogMySQLConnection) Then
                        ' The connection is closed but kept, so the next DBConnect reopens it
                        ' through its Closed branch.
                        SyslogMySQLConnection.Close()
                    End If

                    Return resultData
                End Try
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Unlike the inner catch, this one returns Nothing instead of a failed DataSetData.
            RaiseEvent dbError("getDataSQLModule - RetrieveDataset End MySql", ex.Message)
            If Not IsNothing(SyslogMySQLConnection) Then
                SyslogMySQLConnection.Close()
            Else
            End If
            Return Nothing
        End Try
    End Function

End Class
