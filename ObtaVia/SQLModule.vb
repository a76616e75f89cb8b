' Runs SELECT queries against the syslog database and returns the rows in a DataSetData, with
' optional paging and a total row count. RetrieveDataset picks the SQL Server or MySQL path from
' ServerConfiguration.DSN_DatabaseType. Each path opens a new connection through its connect
' function and keeps it in a module field. It then runs a count query and fills a DataSet through
' an adapter. The connection and command fields are shared module state, so each call overwrites
' what the previous one left, and the Finally blocks close the connection before the caller sees
' the data.
Imports PelbeVel
Imports System.Text.RegularExpressions

Module SQLModule
    ''' <summary>
    ''' Not assigned anywhere in this module. Both retrieve functions query only while it is False;
    ''' when it is True they return Nothing without touching the database.
    ''' </summary>
    Public SyslogSQLConnectionState As Boolean
    ''' <summary>
    ''' Overwritten by each DBConnect_MSSql call and closed by the retrieve function that opened it.
    ''' </summary>
    Private SyslogSQLConnection As System.Data.SqlClient.SqlConnection
    Private SyslogODBCConnection As System.Data.Odbc.OdbcConnection
    Private SyslogMySQLConnection As MySql.Data.MySqlClient.MySqlConnection
    Private SyslogSQLCommand As System.Data.SqlClient.SqlCommand
    Private SyslogMySQLCommand As MySql.Data.MySqlClient.MySqlCommand
    ''' <summary>
    ''' Opens SQL Server catalog logging on Hostname with Windows integrated security. Username,
    ''' Password and DSNName are accepted but do not appear in the connection string. Any exception
    ''' from Open gives False.
    ''' </summary>
    Public Function DBConnect_MSSql(ByVal Username As String, ByVal Password As String, ByVal Hostname As String, ByVal DSNName As String) As Boolean
        Try
            SyslogSQLConnection = New System.Data.SqlClient.SqlConnection
            SyslogSQLConnection.ConnectionString = "Initial Catalog=logging;Data Source=" & Hostname & ";Integrated Security=SSPI;"

            SyslogSQLConnection.Open()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a pooled MySQL connection string from the arguments and the configured connect
    ''' timeout. The retrieve path passes DSN_Name as Hostname and DSN_DatabaseName as the catalog.
    ''' Returns False instead of throwing when Open fails.
    ''' </summary>
    Public Function DBConnect(ByVal Username As String, ByVal Password As String, ByVal Hostname As String, ByVal DSNName As String) As Boolean
        Try
            SyslogMySQLConnection = New MySql.Data.MySqlClient.MySqlConnection
            ' Allow Zero Datetime lets rows holding zero dates be read without a conversion error.
            SyslogMySQLConnection.ConnectionString = "user id=" & Username & ";password=" & Password & ";initial catalog=" & DSNName & ";data source=" & Hostname & ";Connection Lifetime = 0; Connect Timeout=" & ServerConfiguration.DSN_ConnectionTimeout & "; Pooling=true; Max Pool Size=100;Allow Zero Datetime=True"

            SyslogMySQLConnection.Open()

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Opens an ODBC connection from a fixed driver string rather than from ServerConfiguration,
    ''' and returns False on any error.
    ''' </summary>
    Public Function DBConnectODBCSQL() As Boolean
        Try
            Dim ODBCString As String = "DRIVER={MySQL ODBC 3.51 Driver}; SERVER=localhost; DATABASE=logging2004; UID=root; PASSWORD=; OPTION=3;"

            SyslogODBCConnection = New System.Data.Odbc.OdbcConnection(ODBCString)
            SyslogODBCConnection.Open()

            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Entry point for callers; the configured database type decides the path. The SQL Server path
    ''' takes no table-name argument, so its paged rows always land in a table named eventlog. Any
    ''' other database type, or an exception, gives Nothing.
    ''' </summary>
    Public Function RetrieveDataset(ByVal SqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "", Optional ByVal DataSetTableName As String = "") As DataSetData
        Try
            If ServerConfiguration.DSN_DatabaseType = DatabaseType.MSSql Then
                Return RetrieveDatasetMSSql(SqlString, Page, PageSize, SQLCountString)
            ElseIf ServerConfiguration.DSN_DatabaseType = DatabaseType.MySQL Then
                Return RetrieveDatasetMySql(SqlString, Page, PageSize, SQLCountString, DataSetTableName)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Page is zero-based, and a PageSize of 0 turns paging off. The steps are: connect, build an
    ''' adapter over the original query, derive a count query, run it as a scalar, then fill the
    ''' DataSet.
    ''' </summary>
    Public Function RetrieveDatasetMSSql(ByVal SqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "") As DataSetData
        Try
            Dim DataSet As New DataSetData
            Dim DBTotalPages As Long
            'Check for Valid Connection
            If SyslogSQLConnectionState = True Then
            Else
                Try
                    If DBConnect_MSSql(ServerConfiguration.DSN_Username, ServerConfiguration.DSN_Password, ServerConfiguration.DSN_Name, ServerConfiguration.DSN_DatabaseName) = True Then
                        Dim Myadapter As New System.Data.SqlClient.SqlDataAdapter
                        ' The adapter keeps this command with the original SqlString. The count
                        ' derivation below rewrites only the local variable, so the fill still
                        ' runs the full query.
                        SyslogSQLCommand = New System.Data.SqlClient.SqlCommand(SqlString, SyslogSQLConnection)

                        Myadapter.SelectCommand = SyslogSQLCommand
                        Myadapter.SelectCommand.CommandTimeout = ServerConfiguration.DSN_CommandTimeout

                        ' The count query is derived by replacing everything before the first FROM
                        ' with "SELECT Count(*) ", then cutting at ORDER BY; a GROUP BY query is
                        ' counted as a derived table, so the count covers the groups.
                        ' Matching is case-insensitive. For example, "select id from eventlog
                        ' where x=1 order by id" becomes "SELECT Count(*) from eventlog where x=1
                        ' ".
                        If SQLCountString = "" Then
                            If Regex.IsMatch(SqlString, "\bFROM\b", RegexOptions.IgnoreCase) Then
                                Dim InStrPos As Integer = Regex.Match(SqlString, "\bFROM\b", RegexOptions.IgnoreCase).Index + 1
                                If InStrPos > 0 Then
                                    ' The position is 1-based, so Right keeps the text from FROM on.
                                    ' With FROM at position 11 in a 40-character string, the last
                                    ' 30 characters are kept.
                                    SqlString = "SELECT Count(*) " & Microsoft.VisualBasic.Right(SqlString, Len(SqlString) - (InStrPos - 1))
                                End If
                            End If
                            ' InStr is 1-based, so Left with InStrPos - 1 keeps everything before
                            ' ORDER BY.
                            If InStr(UCase(SqlString), "ORDER BY") > 0 Then
                                Dim InStrPos As Integer = InStr(UCase(SqlString), "ORDER BY")
                                If InStrPos > 0 Then
                                    SqlString = Microsoft.VisualBasic.Left(SqlString, InStrPos - 1)
                                End If
                            End If
                            If InStr(UCase(SqlString), "GROUP BY") > 0 Then
                                Dim InStrPos As Integer = InStr(UCase(SqlString), "GROUP BY")
                                If InStrPos > 0 Then
                                    ' SqlString now starts with the literal "SELECT Count(*) ".
                                    ' Replacing that first occurrence with "SELECT 1 AS n " yields
                                    ' one row per group, and the outer count(*) counts those rows.
                                    ' For example, "select host, count(*) from eventlog group by
                                    ' host" over 3 hosts gives 3.
                                    SqlString = "select count(*) from (" & Replace(SqlString, "SELECT Count(*) ", "SELECT 1 AS n ", 1, 1) & ") as x"
                                End If
                            End If
                        Else
                            SqlString = SQLCountString
                        End If

                        Dim CmdGet As New System.Data.SqlClient.SqlCommand(SqlString, SyslogSQLConnection)
                        CmdGet.CommandTimeout = ServerConfiguration.DSN_CommandTimeout
                        ' ExecuteScalar returns an Object, which VB converts to Long on
                        ' assignment.
                        Dim DBTotalRecords As Long = CmdGet.ExecuteScalar()

                        Dim MyDataset As New System.Data.DataSet("syslogdataset")
                        If PageSize > 0 Then
                            ' For example, 45 records with PageSize 20 give Ceiling(2.25) = 3
                            ' pages.
                            DBTotalPages = Math.Ceiling(DBTotalRecords / PageSize)
                            Dim StartPosition As Integer
                            If Page > 0 Then
                                ' Page 2 with PageSize 20 starts at row 40. Fill skips that many
                                ' rows of the full result and keeps at most PageSize rows in table
                                ' eventlog.
                                StartPosition = Page * PageSize
                            Else
                                StartPosition = 0
                            End If
                            Dim NumRecords As Integer = Myadapter.Fill(MyDataset, StartPosition, PageSize, "eventlog")
                        Else
                            Dim NumRecords As Integer = Myadapter.Fill(MyDataset)
                        End If
                        If MyDataset.Tables.Count > 0 Then
                            DataSet.Data = MyDataset
                            DataSet.Status = True
                            DataSet.StatusText = "Data Received"
                            DataSet.TotalRecords = DBTotalRecords
                            ' TotalPages holds the last zero-based page index, so 3 pages give 2.
                            ' Without paging DBTotalPages stays 0, so TotalPages is -1.
                            DataSet.TotalPages = DBTotalPages - 1
                            Return DataSet
                        Else
                            ' No table was filled. The connection is closed and execution falls
                            ' through to Return Nothing below.
                            MyDataset.Clear()
                            MyDataset = Nothing
                            SyslogSQLConnection.Close()
                        End If
                    End If
                Catch ex As Exception
                    ' Errors from the count or the fill come back as a DataSetData with Status
                    ' False and the exception text, not as Nothing.
                    DataSet.Data = Nothing
                    DataSet.Status = False
                    DataSet.StatusText = ex.Message
                    Return DataSet
                Finally
                    ' This also runs after the Return statements above, so the returned DataSet is
                    ' already disconnected from the database.
                    If SyslogSQLConnection IsNot Nothing Then
                        SyslogSQLConnection.Close()
                    End If
                End Try
            End If
            ' Reached when the state flag is True, when connecting fails, or when no table was
            ' filled.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as RetrieveDatasetMSSql, for MySQL, with two additions.
    ''' DatasetTableName names the paged result table, falling back to eventlog when empty. A
    ''' SQLCountString of "NOCOUNT" skips the count query.
    ''' </summary>
    Public Function RetrieveDatasetMySql(ByVal SqlString As String, Optional ByVal Page As Integer = 0, Optional ByVal PageSize As Integer = 0, Optional ByVal SQLCountString As String = "", Optional ByVal DatasetTableName As String = "") As DataSetData
        Try
            Dim DataSet As New DataSetData
            Dim DBTotalPages As Long
            Dim DBTotalRecords As Long
            'Check for Valid Connection
            If SyslogSQLConnectionState = True Then
            Else
                Try
                    If DBConnect(ServerConfiguration.DSN_Username, ServerConfiguration.DSN_Password, ServerConfiguration.DSN_Name, ServerConfiguration.DSN_DatabaseName) = True Then
                        Dim Myadapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                        ' The command keeps the caller's original query text, which both the fill
                        ' and the GROUP BY count below rely on.
                        SyslogMySQLCommand = New MySql.Data.MySqlClient.MySqlCommand(SqlString, SyslogMySQLConnection)
                        Myadapter.SelectCommand = SyslogMySQLCommand


                        ' The count derivation matches the SQL Server path up to the GROUP BY
                        ' step.
                        If SQLCountString = "" Then
                            If Regex.IsMatch(SqlString, "\bFROM\b", RegexOptions.IgnoreCase) Then
                                Dim InStrPos As Integer = Regex.Match(SqlString, "\bFROM\b", RegexOptions.IgnoreCase).Index + 1
                                If InStrPos > 0 Then
                                    SqlString = "SELECT Count(*) " & Microsoft.VisualBasic.Right(SqlString, Len(SqlString) - (InStrPos - 1))
                                End If
                            End If
                            If InStr(UCase(SqlString), "ORDER BY") > 0 Then
                                Dim InStrPos As Integer = InStr(UCase(SqlString), "ORDER BY")
                                If InStrPos > 0 Then
                                    SqlString = Microsoft.VisualBasic.Left(SqlString, InStrPos - 1)
                                End If
                            End If
                            If InStr(UCase(SqlString), "GROUP BY") > 0 Then
                                Dim InStrPos As Integer = InStr(UCase(SqlString), "GROUP BY")
                                If InStrPos > 0 Then
                                    ' Wraps the command's unmodified text rather than the
                                    ' rewritten SqlString, so the outer count(*) counts the rows
                                    ' the grouped query returns, one per group.
                                    SqlString = "select count(*) from (" & SyslogMySQLCommand.CommandText & ") as x"
                                End If
                            End If
                        Else
                            ' "NOCOUNT" leaves SqlString unchanged; it only acts as a flag that is
                            ' checked below.
                            If SQLCountString = "NOCOUNT" Then

                            Else
                                SqlString = SQLCountString
                            End If
                        End If

                        If SQLCountString <> "NOCOUNT" Then
                            Dim CmdGet As New MySql.Data.MySqlClient.MySqlCommand(SqlString, SyslogMySQLConnection)
                            ' With NOCOUNT, DBTotalRecords stays 0, so a paged result reports
                            ' TotalRecords 0 and TotalPages -1.
                            DBTotalRecords = CmdGet.ExecuteScalar()
                        End If

                        Dim MyDataset As New System.Data.DataSet("syslogdataset")
                        If PageSize > 0 Then
                            ' For example, 101 records with PageSize 50 give Ceiling(2.02) = 3,
                            ' reported below as TotalPages 2.
                            DBTotalPages = Math.Ceiling(DBTotalRecords / PageSize)
                            Dim StartPosition As Integer
                            If Page > 0 Then
                                StartPosition = Page * PageSize
                            Else
                                StartPosition = 0
                            End If
                            Dim NumRecords As Integer
                            ' The table name only matters for paged fills; an unpaged Fill uses
                            ' the adapter's default table name.
                            If DatasetTableName <> "" Then
                                NumRecords = Myadapter.Fill(MyDataset, StartPosition, PageSize, DatasetTableName)
                            Else
                                NumRecords = Myadapter.Fill(MyDataset, StartPosition, PageSize, "eventlog")
                            End If

                        Else
                            Dim NumRecords As Integer
                            NumRecords = Myadapter.Fill(MyDataset)
                        End If
                        If MyDataset.Tables.Count > 0 Then
                            DataSet.Data = MyDataset
                            DataSet.Status = True
                            DataSet.StatusText = "Data Received"
                            DataSet.TotalRecords = DBTotalRecords
                            ' This is the same last zero-based page index as on the SQL Server
                            ' path.
                            DataSet.TotalPages = DBTotalPages - 1
                            Return DataSet
                        Else
                            MyDataset.Clear()
                            MyDataset = Nothing
                            SyslogMySQLConnection.Close()
                            ' Setting the field to Nothing makes the Finally check skip a second
                            ' Close.
                            SyslogMySQLConnection = Nothing
                        End If
                    End If
                Catch ex As Exception
                    DataSet.Data = Nothing
                    DataSet.Status = False
                    DataSet.StatusText = ex.Message
                    Return DataSet
                Finally
                    ' This runs after the Return statements above as well, closing the pooled
                    ' connection before the caller reads the data.
                    If SyslogMySQLConnection IsNot Nothing Then
                        SyslogMySQLConnection.Close()
                    End If
                End Try
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
