' Reads SNMP interface rows joined to their device records and returns them wrapped in a
' PelbeVel.DataSetData. The rows can be filtered by admin and operational status, by the
' collectstats flag, or by text in the interface alias. Each method chooses one of two paths from
' mDBDatabaseType: MSSQL uses SqlClient and writes the numeric filters into the SQL text, while
' MySQL uses MySqlClient with named parameters. Both paths open a new connection from the shared
' mConnectionsString, fill a DataSet through a data adapter, and set Data, Status and StatusText
' on success. Failures are reported through the LogDBError event and are not rethrown, so the
' caller gets Nothing or a partly filled result, depending on the path.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    '****************************************************************************************
    '*  SNMP
    '****************************************************************************************
    Public Function SNMPgetAllInterfacesByStatus(ByVal Adminstatus As Integer, ByVal OperStatus As Integer) As PelbeVel.DataSetData

        ' Returns interfaces of active devices whose ifAdminStatus and ifOperStatus equal the two
        ' arguments. sql is declared outside the branches so the MSSQL catch can log the exact
        ' text that failed.
        Dim sql As String = "" ' set the string
        ' objDataSet and results are created before the Try so that both database branches and the
        ' Finally blocks work on the same instances.
        Dim objDataSet As New DataSet
        Dim results As New PelbeVel.DataSetData
        Try

            ' Only MSSQL and MYSQL are handled. Any other database type skips both blocks and
            ' reaches the Return Nothing after them.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The cross join plus the equality test on the device address acts as an inner
                ' join, so interfaces with no matching device row are dropped. The integer
                ' arguments are concatenated as text: Adminstatus 1 and OperStatus 2 give
                ' ifOperStatus = 2 and ifAdminStatus = 1. GROUP BY lists every selected column, so
                ' rows that agree on all of them collapse into one, as DISTINCT would.
                sql = "SELECT devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', " &
                    " snmpinterfaces.nodeID AS 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size', " &
                    " snmpinterfaces.ifSpeed AS 'Speed (bps)', snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status', " &
                    " snmpinterfaces.ifOperStatus AS 'Operational Status', snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " FROM snmpinterfaces cross join devices " &
                    " where (snmpinterfaces.device = devices.ipaddress) and (snmpinterfaces.ifOperStatus = " & OperStatus & ") AND (devices.active = 1) and (snmpinterfaces.ifAdminStatus = " & Adminstatus & ")" &
                    " group by devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr, snmpinterfaces.ifName , snmpinterfaces.ifAlias, " &
                    " snmpinterfaces.nodeID , snmpinterfaces.ifType , snmpinterfaces.ifMTU , " &
                    " snmpinterfaces.ifSpeed , snmpinterfaces.ifPhysAddress , snmpinterfaces.ifAdminStatus , " &
                    " snmpinterfaces.ifOperStatus , snmpinterfaces.ifLastChange , snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " ORDER BY devices.ipaddress"
                Try

                    ' Connection 
                    Using mConnection As New SqlClient.SqlConnection(mConnectionsString)
                        ' Each call opens its own connection. The nested Using blocks dispose the
                        ' adapter, command and connection in reverse order, even when Fill throws,
                        ' before the Catch below runs.
                        mConnection.Open()

                        ' Command
                        Using command1 As New SqlClient.SqlCommand(sql, mConnection)

                            ' Data Adapter
                            Using adapter1 As New SqlClient.SqlDataAdapter
                                adapter1.SelectCommand = command1
                                ' The DataSet is new for this call, so the table Fill adds is
                                ' Tables(0).
                                adapter1.Fill(objDataSet)
                                ' Rows.Count is an Integer, so IsNothing on it returns False and
                                ' this branch runs whenever Tables(0) exists. A query that matches
                                ' zero rows still comes back with Status True and an empty table.
                                If Not IsNothing(objDataSet.Tables(0).Rows.Count) Then
                                    results.Data = objDataSet
                                    results.Status = True
                                    results.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    ' Returning from inside the Using blocks still disposes their objects before
                    ' control leaves the method.
                    Return results
                Catch ex As Exception
                    ' This path logs the full exception text together with the SQL string, then
                    ' returns Nothing, so callers must test for Nothing before reading Status.
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus : reading data failed ", ex.ToString & " SQLString " & sql)
                    Return Nothing
                End Try

            End If

            ' This test is separate from the MSSQL block. That block always returns, so this code
            ' runs only when the type is MYSQL.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The second column is snmpinterfaces.device rather than devices.ipaddress, so
                ' code that reads the table by column name sees a different name per database. The
                ' LEFT OUTER JOIN still drops interfaces without a device, because devices.active
                ' = 1 is not true when the device columns are null. There is no GROUP BY, so
                ' several device rows with the same address repeat an interface. Rows are ordered
                ' by the Interface ID alias rather than by address.
                sql = "SELECT devices.deviceID, snmpinterfaces.device, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', " &
                          " snmpinterfaces.nodeID AS 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size'," &
                          " snmpinterfaces.ifSpeed AS 'Speed (bps)', " &
                          " snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status'," &
                          " snmpinterfaces.ifOperStatus AS 'Operational Status',  snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity," &
                          " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, " &
                          " snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps " &
                          " FROM snmpinterfaces LEFT OUTER JOIN " &
                          " devices ON devices.ipaddress = snmpinterfaces.device " &
                          " WHERE (snmpinterfaces.ifOperStatus = @OperStatus) AND (devices.active = 1) AND (snmpinterfaces.ifAdminStatus = @AdminStatus) " &
                          " ORDER BY `Interface ID` "
                Try

                    ' Connection 
                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()

                        ' Command
                        Using command1 As New MySqlCommand(sql, mConnection)
                            ' The values are bound as named parameters, so the SQL text is the
                            ' same on every call. Only the placeholder names must match those in
                            ' the query.
                            command1.Parameters.AddWithValue("@OperStatus", OperStatus)
                            command1.Parameters.AddWithValue("@AdminStatus", Adminstatus)

                            ' Data Adapter
                            Using adapter1 As New MySqlDataAdapter
                                adapter1.SelectCommand = command1
                                adapter1.Fill(objDataSet)
                                If Not IsNothing(objDataSet.Tables(0).Rows.Count) Then
                                    results.Data = objDataSet
                                    results.Status = True
                                    results.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return results
                Catch ex As Exception
                    ' Only ex.Message is logged on this path, without the SQL text.
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus", ex.Message)
                    ' Unlike the MSSQL path, a failure here returns the results object rather than
                    ' Nothing. When Fill has failed, this method has not assigned Data, Status or
                    ' StatusText.
                    Return results
                Finally
                    ' In VB the Return value is captured before Finally runs, so clearing the
                    ' locals here does not change the object the caller receives.
                    results = Nothing
                    objDataSet = Nothing
                End Try

            End If

            ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return Nothing

        Catch ex As Exception
            ' Each inner Try catches every exception from its query, so this handler sees only
            ' exceptions raised outside those blocks.
            RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus", ex.ToString)
            Return Nothing
        Finally
            ' Runs on every exit, including the returns from inside the inner blocks.
            results = Nothing
            objDataSet = Nothing
            sql = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Works like SNMPgetAllInterfacesByStatus, but also requires collectstats = 1 in both
    ''' databases. The result is the status-matched interfaces of active devices whose collectstats
    ''' flag is 1.
    ''' </summary>
    Public Function SNMPgetAllInterfacesMonitoredByStatus(ByVal Adminstatus As Integer, ByVal OperStatus As Integer) As PelbeVel.DataSetData

        Dim sql As String = "" ' set the string
        Dim objDataSet As New DataSet
        Dim results As New PelbeVel.DataSetData
        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Matches the first method's MSSQL query except for the added collectstats = 1
                ' condition. When columns change, both queries need the same change.
                sql = "SELECT devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', " &
                    " snmpinterfaces.nodeID AS 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size', " &
                    " snmpinterfaces.ifSpeed AS 'Speed (bps)', snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status', " &
                    " snmpinterfaces.ifOperStatus AS 'Operational Status', snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " FROM snmpinterfaces cross join devices " &
                    " where (snmpinterfaces.device = devices.ipaddress) and (snmpinterfaces.ifOperStatus = " & OperStatus & ") AND (devices.active = 1) AND (snmpinterfaces.collectstats = 1) and (snmpinterfaces.ifAdminStatus = " & Adminstatus & ")" &
                    " group by devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr, snmpinterfaces.ifName , snmpinterfaces.ifAlias, " &
                    " snmpinterfaces.nodeID , snmpinterfaces.ifType , snmpinterfaces.ifMTU , " &
                    " snmpinterfaces.ifSpeed , snmpinterfaces.ifPhysAddress , snmpinterfaces.ifAdminStatus , " &
                    " snmpinterfaces.ifOperStatus , snmpinterfaces.ifLastChange , snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " ORDER BY devices.ipaddress"
                Try

                    ' Connection 
                    Using mConnection As New SqlClient.SqlConnection(mConnectionsString)
                        mConnection.Open()

                        ' Command
                        Using command1 As New SqlClient.SqlCommand(sql, mConnection)

                            ' Data Adapter
                            Using adapter1 As New SqlClient.SqlDataAdapter
                                adapter1.SelectCommand = command1
                                adapter1.Fill(objDataSet)
                                If Not IsNothing(objDataSet.Tables(0).Rows.Count) Then
                                    results.Data = objDataSet
                                    results.Status = True
                                    results.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return results
                Catch ex As Exception
                    ' The event label names SNMPgetAllInterfacesByStatus, so log entries from this
                    ' method carry the same label as the first method. The appended SQL text shows
                    ' which query failed.
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus : reading data failed ", ex.ToString & " SQLString " & sql)
                    Return Nothing
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same columns, join and ordering as the first method's MySQL query, with
                ' collectstats = 1 added to the WHERE clause.
                sql = "SELECT devices.deviceID, snmpinterfaces.device, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', " &
                          " snmpinterfaces.nodeID AS 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size'," &
                          " snmpinterfaces.ifSpeed AS 'Speed (bps)', " &
                          " snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status'," &
                          " snmpinterfaces.ifOperStatus AS 'Operational Status',  snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity," &
                          " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, " &
                          " snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps " &
                          " FROM snmpinterfaces LEFT OUTER JOIN " &
                          " devices ON devices.ipaddress = snmpinterfaces.device " &
                          " WHERE (snmpinterfaces.ifOperStatus = @OperStatus) AND (devices.active = 1) AND (snmpinterfaces.collectstats = 1) AND (snmpinterfaces.ifAdminStatus = @AdminStatus) " &
                          " ORDER BY `Interface ID` "
                Try

                    ' Connection 
                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()

                        ' Command
                        Using command1 As New MySqlCommand(sql, mConnection)
                            ' Named parameters, so the order of these two calls does not matter.
                            command1.Parameters.AddWithValue("@OperStatus", OperStatus)
                            command1.Parameters.AddWithValue("@AdminStatus", Adminstatus)

                            ' Data Adapter
                            Using adapter1 As New MySqlDataAdapter
                                adapter1.SelectCommand = command1
                                adapter1.Fill(objDataSet)
                                If Not IsNothing(objDataSet.Tables(0).Rows.Count) Then
                                    results.Data = objDataSet
                                    results.Status = True
                                    results.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return results
                Catch ex As Exception
                    ' As in the first method, only ex.Message is logged, under the
                    ' SNMPgetAllInterfacesByStatus label.
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus", ex.Message)
                    ' Returns the results object and not Nothing, as in the first method's MySQL
                    ' path.
                    Return results
                Finally
                    results = Nothing
                    objDataSet = Nothing
                End Try

            End If

            ' Reached only for a database type other than MSSQL or MYSQL.
            Return Nothing

        Catch ex As Exception
            ' Only exceptions raised outside the inner Try blocks arrive here.
            RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus", ex.ToString)
            Return Nothing
        Finally
            results = Nothing
            objDataSet = Nothing
            sql = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Finds interfaces whose ifAlias contains AliasName anywhere, optionally narrowed by
    ''' collectstats through the Monitored tristate. Unlike the other three methods, it does not
    ''' require devices.active = 1, and it keeps the same column set and grouping on both databases.
    ''' </summary>
    Public Function SNMPgetAllInterfacesByAlias(ByVal AliasName As String, Optional ByVal Monitored As PelbeVel.Tristates = PelbeVel.Tristates.dbnulls) As PelbeVel.DataSetData

        Dim sql As String = "" ' set the string
        Dim objDataSet As New DataSet
        Dim results As New PelbeVel.DataSetData
        ' Extra WHERE fragment built from Monitored. It stays empty for dbnulls and for any value
        ' outside the three cases, because the Select Case has no Case Else.
        Dim whereMonitored As String = ""
        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' dbtrue adds collectstats = 1 and dbfalse adds collectstats = 0. The fragment
                ' starts with AND so it can follow the alias condition directly.
                Select Case Monitored
                    Case PelbeVel.Tristates.dbnulls
                        whereMonitored = ""
                    Case PelbeVel.Tristates.dbtrue
                        whereMonitored = " AND (snmpinterfaces.collectstats = 1) "
                    Case PelbeVel.Tristates.dbfalse
                        whereMonitored = " AND (snmpinterfaces.collectstats = 0) "
                End Select

                ' AliasName goes in as a parameter and is wrapped in % on the server, so 'core'
                ' matches 'core-uplink' and 'to core'. Wildcard characters inside AliasName keep
                ' their LIKE meaning; for example, '_' matches any single character. Rows whose
                ' ifAlias is NULL never match.
                sql = "SELECT devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', " &
                    " snmpinterfaces.nodeID AS 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size', " &
                    " snmpinterfaces.ifSpeed AS 'Speed (bps)', snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status', " &
                    " snmpinterfaces.ifOperStatus AS 'Operational Status', snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " FROM snmpinterfaces cross join devices " &
                    " where (snmpinterfaces.device = devices.ipaddress) and (snmpinterfaces.ifalias like '%' + @AliasName + '%') " & whereMonitored & " " &
                    " group by devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr, snmpinterfaces.ifName , snmpinterfaces.ifAlias, " &
                    " snmpinterfaces.nodeID , snmpinterfaces.ifType , snmpinterfaces.ifMTU , " &
                    " snmpinterfaces.ifSpeed , snmpinterfaces.ifPhysAddress , snmpinterfaces.ifAdminStatus , " &
                    " snmpinterfaces.ifOperStatus , snmpinterfaces.ifLastChange , snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " ORDER BY devices.ipaddress"
                Try

                    ' Connection 
                    Using mConnection As New SqlClient.SqlConnection(mConnectionsString)
                        mConnection.Open()

                        ' Command
                        Using command1 As New SqlClient.SqlCommand(sql, mConnection)
                            ' A Nothing AliasName becomes an empty string. The pattern is then %%,
                            ' which matches every non-null alias.
                            command1.Parameters.AddWithValue("@AliasName", If(AliasName, ""))

                            ' Data Adapter
                            Using adapter1 As New SqlClient.SqlDataAdapter
                                adapter1.SelectCommand = command1
                                adapter1.Fill(objDataSet)
                                If Not IsNothing(objDataSet.Tables(0).Rows.Count) Then
                                    results.Data = objDataSet
                                    results.Status = True
                                    results.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return results
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByAlias : reading Data failed ", ex.ToString & " SQLString " & sql)
                    Return Nothing
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same fragment selection as in the MSSQL block. The two Select Case blocks must
                ' stay identical for both databases to filter alike.
                Select Case Monitored
                    Case PelbeVel.Tristates.dbnulls
                        whereMonitored = ""
                    Case PelbeVel.Tristates.dbtrue
                        whereMonitored = " AND (snmpinterfaces.collectstats = 1) "
                    Case PelbeVel.Tristates.dbfalse
                        whereMonitored = " AND (snmpinterfaces.collectstats = 0) "
                End Select

                ' This MySQL query keeps the MSSQL shape: a cross join, devices.ipaddress as the
                ' second column, GROUP BY, and ORDER BY address. Only the pattern differs, built
                ' with CONCAT because + in MySQL is numeric addition rather than string joining.
                sql = "SELECT devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', " &
                    " snmpinterfaces.nodeID AS 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size', " &
                    " snmpinterfaces.ifSpeed AS 'Speed (bps)', snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status', " &
                    " snmpinterfaces.ifOperStatus AS 'Operational Status', snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " FROM snmpinterfaces cross join devices " &
                    " where (snmpinterfaces.device = devices.ipaddress) and (snmpinterfaces.ifalias like CONCAT('%', @AliasName, '%')) " & whereMonitored & " " &
                    " group by devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr, snmpinterfaces.ifName , snmpinterfaces.ifAlias, " &
                    " snmpinterfaces.nodeID , snmpinterfaces.ifType , snmpinterfaces.ifMTU , " &
                    " snmpinterfaces.ifSpeed , snmpinterfaces.ifPhysAddress , snmpinterfaces.ifAdminStatus , " &
                    " snmpinterfaces.ifOperStatus , snmpinterfaces.ifLastChange , snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " ORDER BY devices.ipaddress"
                Try

                    ' Connection 
                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()

                        ' Command
                        Using command1 As New MySqlCommand(sql, mConnection)
                            ' Same rule as the MSSQL branch: Nothing becomes an empty string,
                            ' which matches every non-null alias.
                            command1.Parameters.AddWithValue("@AliasName", If(AliasName, ""))

                            ' Data Adapter
                            Using adapter1 As New MySqlDataAdapter
                                adapter1.SelectCommand = command1
                                adapter1.Fill(objDataSet)
                                If Not IsNothing(objDataSet.Tables(0).Rows.Count) Then
                                    results.Data = objDataSet
                                    results.Status = True
                                    results.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return results
                Catch ex As Exception
                    ' The log label is this method's name, with only ex.Message and no SQL text.
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByAlias", ex.Message)
                    ' A failure returns the results object, not Nothing. This method has not set
                    ' Status on it.
                    Return results
                Finally
                    results = Nothing
                    objDataSet = Nothing
                End Try

            End If

            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing

        Catch ex As Exception
            ' Catches only exceptions raised outside the inner Try blocks, such as none from the
            ' Select Case.
            RaiseEvent LogDBError("SNMPgetAllInterfacesByAlias", ex.ToString)
            Return Nothing
        Finally
            results = Nothing
            objDataSet = Nothing
            sql = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns interfaces of active devices whose ifAdminStatus is fixed at 1 and whose
    ''' collectstats equals collectStats. ifOperStatus is not filtered. For example, collectStats 0
    ''' returns the admin-status-1 interfaces with collectstats 0, the same flag value that
    ''' Tristates.dbfalse selects in SNMPgetAllInterfacesByAlias.
    ''' </summary>
    Public Function SNMPgetAllInterfacesMonitoredByCollectStats(ByVal collectStats As Integer) As PelbeVel.DataSetData

        Dim sql As String = "" ' set the string
        Dim objDataSet As New DataSet
        Dim results As New PelbeVel.DataSetData
        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' ifadminstatus = 1 is fixed in the text, and only collectStats is concatenated: 0
                ' gives collectstats = 0. The cross join with the address test and the full GROUP
                ' BY behave as in the first method.
                sql = "SELECT devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', " &
                    " snmpinterfaces.nodeID AS 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size', " &
                    " snmpinterfaces.ifSpeed AS 'Speed (bps)', snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status', " &
                    " snmpinterfaces.ifOperStatus AS 'Operational Status', snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " FROM snmpinterfaces cross join devices " &
                    " where (snmpinterfaces.device = devices.ipaddress) AND (devices.active = 1) AND (snmpinterfaces.collectstats = " & collectStats & ") and (snmpinterfaces.ifadminstatus = 1)" &
                    " group by devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr, snmpinterfaces.ifName , snmpinterfaces.ifAlias, " &
                    " snmpinterfaces.nodeID , snmpinterfaces.ifType , snmpinterfaces.ifMTU , " &
                    " snmpinterfaces.ifSpeed , snmpinterfaces.ifPhysAddress , snmpinterfaces.ifAdminStatus , " &
                    " snmpinterfaces.ifOperStatus , snmpinterfaces.ifLastChange , snmpinterfaces.StatusSeverity, " &
                    " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps" &
                    " ORDER BY devices.ipaddress"
                Try

                    ' Connection 
                    Using mConnection As New SqlClient.SqlConnection(mConnectionsString)
                        ' A new connection for this call only, closed by the Using block on both
                        ' success and failure.
                        mConnection.Open()

                        ' Command
                        Using command1 As New SqlClient.SqlCommand(sql, mConnection)

                            ' Data Adapter
                            Using adapter1 As New SqlClient.SqlDataAdapter
                                adapter1.SelectCommand = command1
                                adapter1.Fill(objDataSet)
                                ' As in the other methods, this test passes whenever Tables(0)
                                ' exists, so an empty result still returns Status True.
                                If Not IsNothing(objDataSet.Tables(0).Rows.Count) Then
                                    results.Data = objDataSet
                                    results.Status = True
                                    results.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return results
                Catch ex As Exception
                    ' This method also logs under the SNMPgetAllInterfacesByStatus label. The SQL
                    ' text shows the collectstats value that was used.
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus : reading data failed ", ex.ToString & " SQLString " & sql)
                    Return Nothing
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The second column is snmpinterfaces.device, so the column name differs from the
                ' MSSQL result, and collectStats goes in as a parameter.
                sql = "SELECT devices.deviceID, snmpinterfaces.device, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', " &
                          " snmpinterfaces.nodeID AS 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size'," &
                          " snmpinterfaces.ifSpeed AS 'Speed (bps)', " &
                          " snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status'," &
                          " snmpinterfaces.ifOperStatus AS 'Operational Status',  snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity," &
                          " snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, " &
                          " snmpinterfaces.collectstats, snmpinterfaces.ifInbps, snmpinterfaces.ifOutbps " &
                          " FROM snmpinterfaces LEFT OUTER JOIN " &
                          " devices ON devices.ipaddress = snmpinterfaces.device " &
                          " WHERE (devices.active = 1) AND (snmpinterfaces.collectstats = @CollectStats) AND (snmpinterfaces.ifAdminStatus = 1) " &
                          " ORDER BY `Interface ID` "
                Try

                    ' Connection 
                    Using mConnection As New MySqlConnection(mConnectionsString)
                        mConnection.Open()

                        ' Command
                        Using command1 As New MySqlCommand(sql, mConnection)
                            ' The value is bound to @CollectStats. The fixed ifAdminStatus = 1
                            ' stays in the SQL text.
                            command1.Parameters.AddWithValue("@CollectStats", collectStats)

                            ' Data Adapter
                            Using adapter1 As New MySqlDataAdapter
                                adapter1.SelectCommand = command1
                                adapter1.Fill(objDataSet)
                                If Not IsNothing(objDataSet.Tables(0).Rows.Count) Then
                                    results.Data = objDataSet
                                    results.Status = True
                                    results.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using
                    Return results
                Catch ex As Exception
                    ' Logged under the SNMPgetAllInterfacesByStatus label with only ex.Message.
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus", ex.Message)
                    ' Returns the results object on failure, as in the other MySQL paths, not
                    ' Nothing.
                    Return results
                Finally
                    ' Clearing these locals does not affect the value already chosen by Return.
                    results = Nothing
                    objDataSet = Nothing
                End Try

            End If

            ' Reached only when mDBDatabaseType matches neither handled type.
            Return Nothing

        Catch ex As Exception
            ' Only exceptions raised outside the inner Try blocks reach this handler, which logs
            ' the full exception text.
            RaiseEvent LogDBError("SNMPgetAllInterfacesByStatus", ex.ToString)
            Return Nothing
        Finally
            results = Nothing
            objDataSet = Nothing
            sql = Nothing
        End Try

    End Function

End Class
