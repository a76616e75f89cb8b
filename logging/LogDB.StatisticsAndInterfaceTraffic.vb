' Reads and writes the log database's monitoring tables. It fetches a stored report's type and an
' SNMP interface's description, and it inserts server statistic samples and SNMP interface traffic
' samples. Every method checks the class-level mDBDatabaseType, opens a fresh connection from
' mConnectionsString for its one statement, and lets the Using blocks close that connection. The
' SQL Server and MySQL paths differ in statement text, such as the table hint and the selected
' columns, but both use the same table. Database failures are caught inside each method and
' surface as the LogDBError event plus a fallback return of 0, an empty string or False.
Imports PelbeVel.General
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient


Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    'This class contains all routines for accesing the logdatabase

    'Variables and constants


    Public Function GetArchivedReportDataTypeFromDB(ReportGuid As String) As Integer

        ' The report id is passed as a parameter after trimming, so spaces around the GUID string
        ' do not prevent a match.
        Dim sqlrpts As String = "select reporttype from reportfiles where reportid = @reportid"

        Dim ds As New DataSet

        Try
            ' Any database type other than MSSQL or MYSQL returns 0 without opening a connection.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                    ' This stays 0 when no row matches or reporttype is NULL, so a caller cannot
                    ' tell "not found" from a stored type of 0.
                    Dim reportdatatype As Integer

                    sqlConnection1.Open()

                    Using cmd As New SqlClient.SqlCommand(sqlrpts, sqlConnection1)
                        cmd.Parameters.AddWithValue("@reportid", Trim(ReportGuid))
                        Dim da As New SqlClient.SqlDataAdapter
                        da.SelectCommand = cmd
                        da.Fill(ds)
                        If IsNothing(ds) = False Then
                            ' Only the first row is read; any further rows with the same reportid
                            ' are ignored.
                            If ds.Tables(0).Rows.Count >= 1 Then
                                Dim rowdata As DataRow = ds.Tables(0).Rows(0)
                                If IsDBNull(rowdata.Item(0)) = False Then
                                    reportdatatype = rowdata.Item(0)
                                End If
                            End If
                        End If
                    End Using
                    ' Returning from inside the Using still closes the connection on the way out.
                    Return reportdatatype
                End Using
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                Dim reportdatatype As Integer
                Using sqlConnection1 As New MySqlConnection(mConnectionsString)

                    sqlConnection1.Open()
                    Using mydata As New MySql.Data.MySqlClient.MySqlDataAdapter
                        mydata.SelectCommand = New MySql.Data.MySqlClient.MySqlCommand(sqlrpts, sqlConnection1)
                        mydata.SelectCommand.Parameters.AddWithValue("@reportid", Trim(ReportGuid))
                        mydata.Fill(ds)
                        If IsNothing(ds) = False Then
                            If ds.Tables(0).Rows.Count >= 1 Then
                                Dim rowdata As DataRow = ds.Tables(0).Rows(0)
                                If IsDBNull(rowdata.Item(0)) = False Then
                                    reportdatatype = rowdata.Item(0)
                                End If
                            End If
                        End If
                    End Using

                End Using
                Return reportdatatype
            Else
                Return 0
            End If

        Catch ex As Exception
            ' Unlike the writers below, this failure is only reported when DebugDBClass is set;
            ' otherwise it is silent and looks like a 0 result.
            If DebugDBClass Then
                RaiseEvent LogDBError("GetArchivedReportDataTypeFromDB", ex.Message)
            End If
            Return 0
        End Try

    End Function

    Public Function WriteDataCPUPercentStatisticsToDB(ByVal [DateTime] As Long, ByVal ServerID As String, ByVal Data As Long) As Boolean
        Dim sql As String = ""
        Try
            sql = "insert into ServerStatistics (datetime,serverid,stattype,statdata) values('" & [DateTime] & "', @serverid, '3', '" & Data & "')"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using Objconnection As New SqlClient.SqlConnection(mConnectionsString)
                    Objconnection.Open()
                    Using Objtransaction As New SqlClient.SqlDataAdapter
                        Objtransaction.InsertCommand = New SqlClient.SqlCommand(sql, Objconnection)
                        Objtransaction.InsertCommand.Parameters.AddWithValue("@serverid", If(ServerID, ""))
                        Objtransaction.InsertCommand.ExecuteNonQuery()
                    End Using
                    ' Jumps past the MySQL check to the shared success return.
                    GoTo getfinish
                End Using
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                    sqlConnection1.Open()
                    Using dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                        dataadapter.InsertCommand = New MySql.Data.MySqlClient.MySqlCommand(sql, sqlConnection1)
                        dataadapter.InsertCommand.Parameters.AddWithValue("@serverid", If(ServerID, ""))
                        dataadapter.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
' Reached after either branch, and also when mDBDatabaseType is neither value; in that case
' nothing is inserted, yet True is still returned.
getfinish:
            Return True

        Catch ex As Exception
            ' The event carries the label WriteDataStatisticsToDB, the same label the stattype 1
            ' writer uses, so log entries from the two look alike.
            RaiseEvent LogDBError("WriteDataStatisticsToDB", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same insert shape as the writer above, but with stattype 1; failures raise LogDBError
    ''' unconditionally, not gated by DebugDBClass.
    ''' </summary>
    Public Function WriteDataStatisticsToDB(ByVal [DateTime] As Long, ByVal ServerID As String, ByVal Data As Long) As Boolean
        Dim sql As String = ""
        Try
            sql = "insert into ServerStatistics (datetime,serverid,stattype,statdata) values('" & [DateTime] & "', @serverid, '1', '" & Data & "')"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using Objconnection As New SqlClient.SqlConnection(mConnectionsString)
                    Objconnection.Open()
                    Using Objtransaction As New SqlClient.SqlDataAdapter
                        Objtransaction.InsertCommand = New SqlClient.SqlCommand(sql, Objconnection)
                        Objtransaction.InsertCommand.Parameters.AddWithValue("@serverid", If(ServerID, ""))
                        Objtransaction.InsertCommand.ExecuteNonQuery()
                    End Using
                    GoTo getfinish
                End Using
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                    sqlConnection1.Open()
                    Using dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                        dataadapter.InsertCommand = New MySql.Data.MySqlClient.MySqlCommand(sql, sqlConnection1)
                        dataadapter.InsertCommand.Parameters.AddWithValue("@serverid", If(ServerID, ""))
                        dataadapter.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
getfinish:
            Return True

        Catch ex As Exception
            RaiseEvent LogDBError("WriteDataStatisticsToDB", ex.Message)
            Return False
        Finally
            sql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same insert with stattype 4; its error label matches its own name.
    ''' </summary>
    Public Function WriteDBQueueBufferStatisticsToDB(ByVal [DateTime] As Long, ByVal ServerID As String, ByVal Data As Long) As Boolean
        Dim sql As String = ""
        Try
            sql = "insert into ServerStatistics (datetime,serverid,stattype,statdata) values('" & [DateTime] & "', @serverid, '4', '" & Data & "')"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using Objconnection As New SqlClient.SqlConnection(mConnectionsString)
                    Objconnection.Open()
                    Using Objtransaction As New SqlClient.SqlDataAdapter
                        Objtransaction.InsertCommand = New SqlClient.SqlCommand(sql, Objconnection)
                        Objtransaction.InsertCommand.Parameters.AddWithValue("@serverid", If(ServerID, ""))
                        Objtransaction.InsertCommand.ExecuteNonQuery()
                    End Using
                    GoTo getfinish
                End Using
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                    sqlConnection1.Open()
                    Using dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                        dataadapter.InsertCommand = New MySql.Data.MySqlClient.MySqlCommand(sql, sqlConnection1)
                        dataadapter.InsertCommand.Parameters.AddWithValue("@serverid", If(ServerID, ""))

                        dataadapter.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
getfinish:
            Return True

        Catch ex As Exception
            RaiseEvent LogDBError("WriteDBQueueBufferStatisticsToDB", ex.Message)
            Return False
        Finally
            sql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same insert with stattype 2; its error event is labelled WriteDataStatisticsToDB, like the
    ''' stattype 1 writer.
    ''' </summary>
    Public Function WriteDataSyslogWritesStatisticsToDB(ByVal [DateTime] As Long, ByVal ServerID As String, ByVal Data As Long) As Boolean
        Dim sql As String = ""
        Try
            sql = "insert into ServerStatistics (datetime,serverid,stattype,statdata) values('" & [DateTime] & "', @serverid, '2', '" & Data & "')"
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Using Objconnection As New SqlClient.SqlConnection(mConnectionsString)
                    Objconnection.Open()
                    Using Objtransaction As New SqlClient.SqlDataAdapter
                        Objtransaction.InsertCommand = New SqlClient.SqlCommand(sql, Objconnection)
                        Objtransaction.InsertCommand.Parameters.AddWithValue("@serverid", If(ServerID, ""))
                        Objtransaction.InsertCommand.ExecuteNonQuery()
                    End Using
                    GoTo getfinish
                End Using
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                    sqlConnection1.Open()
                    Using dataadapter As New MySql.Data.MySqlClient.MySqlDataAdapter
                        dataadapter.InsertCommand = New MySql.Data.MySqlClient.MySqlCommand(sql, sqlConnection1)
                        dataadapter.InsertCommand.Parameters.AddWithValue("@serverid", If(ServerID, ""))
                        dataadapter.InsertCommand.ExecuteNonQuery()
                    End Using
                End Using
            End If
getfinish:
            Return True

        Catch ex As Exception
            RaiseEvent LogDBError("WriteDataStatisticsToDB", ex.Message)
            Return False
        Finally
            sql = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a display string for one SNMP interface of one device, matched on device and nodeID.
    ''' Both numbers are concatenated into the query as digits, so Device 7 and Interfaceid 3 give
    ''' "where device = 7 and nodeID = 3".
    ''' </summary>
    Public Function SNMPgetInterfacesDescription(ByVal Device As Long, ByVal Interfaceid As Integer) As String
        Dim sql As String = ""
        Dim ReturnString As String = ""

        Dim ds As New DataSet

        Try


            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The SQL Server query also fetches ifAlias so the result can combine both
                ' columns.
                sql = "Select ifdescr as 'Description', ifAlias as 'Alias' from snmpinterfaces where device = " & Device & " and nodeID = " & Interfaceid
                Try
                    Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()

                        Using cmd As New SqlClient.SqlCommand(sql, sqlConnection1)
                            Dim da As New SqlClient.SqlDataAdapter
                            da.SelectCommand = cmd
                            da.Fill(ds)

                            If IsNothing(ds.Tables(0).Rows.Count) = False Then
                                ' Exactly one matching row is required; zero or several rows leave
                                ' ReturnString empty.
                                If ds.Tables(0).Rows.Count = 1 Then
                                    For Each row As DataRow In ds.Tables(0).Rows
                                        If IsDBNull(row.Item(0)) = False Then
                                            If IsDBNull(row.Item(1)) = False Then
                                                ' Both parts are trimmed and joined with " - ", so
                                                ' ifdescr "eth0 " and ifAlias " uplink" give "eth0 -
                                                ' uplink". A NULL alias gives just the trimmed
                                                ' description, and a NULL description gives an empty
                                                ' string even when an alias exists.
                                                ReturnString = CStr(row.Item(0)).Trim & " - " & CStr(row.Item(1)).Trim
                                            Else
                                                ReturnString = CStr(row.Item(0)).Trim
                                            End If

                                        End If
                                    Next
                                End If
                            Else
                                Return ""
                            End If

                        End Using
                    End Using
                    ' This is still an empty string when the row count was not exactly one or the
                    ' description was NULL.
                    Return ReturnString
                Catch ex As Exception
                    ' The logged message includes the full exception text and the query, which
                    ' helps reproduce a failed lookup.
                    RaiseEvent LogDBError("SNMPgetInterfacesDescription : reading data failed ", ex.ToString & " SqlString " & sql)
                    Return ""

                End Try



            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' The MySQL query selects only ifdescr, so on this database the result never
                ' includes the alias and is not trimmed.
                sql = "Select ifdescr as 'Description' from snmpinterfaces where device = " & Device & " and nodeID = " & Interfaceid
                Try
                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand(sql, sqlConnection1)
                            Dim da As New MySql.Data.MySqlClient.MySqlDataAdapter
                            da.SelectCommand = cmd
                            da.Fill(ds)

                            If IsNothing(ds.Tables(0).Rows.Count) = False Then
                                If ds.Tables(0).Rows.Count = 1 Then
                                    For Each row As DataRow In ds.Tables(0).Rows
                                        ' This tests for Nothing rather than DBNull, so a NULL
                                        ' description reaches CStr; any exception from that is
                                        ' handled by the catch below.
                                        If IsNothing(row.Item(0)) = False Then
                                            ReturnString = CStr(row.Item(0))

                                        End If
                                    Next
                                End If
                            Else
                                Return ""
                            End If

                        End Using
                    End Using
                    Return ReturnString
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetInterfacesDescription", ex.Message)
                    ' Returns ReturnString, which is still empty unless the assignment above
                    ' completed before the failure.
                    Return ReturnString
                End Try

            Else
                Return ""
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetInterfacesDescription", ex.ToString)
            Return ""

        Finally
            ds = Nothing
            sql = Nothing
        End Try


    End Function


    ''' <summary>
    ''' Writes one traffic sample with only the rate and octet columns plus InterfaceType; the
    ''' packet, discard, error, queue and loss columns are not named in this insert. All eight
    ''' arguments are numeric and are concatenated as digits, so Device 7, Timecollected 1000,
    ''' interfaceid 2, rates 800 and 1600, octets 100 and 200, and type 6 produce VALUES
    ''' (7,1000,2,800,100,1600,200,6).
    ''' </summary>
    Public Function SNMP_AddInterfaceTraffic(ByVal Device As Long, ByVal Timecollected As Long, ByVal interfaceid As Integer, ByVal IfInbps As Long, ByVal IfInBytes As Long, ByVal Ifoutbps As Long, ByVal IfOutBytes As Long, ByVal InterfaceType As Integer) As Boolean
        Dim sql As String = ""

        Try
            'If we only have the bandwidth values and not the counters use this one.
            sql = "INSERT INTO snmpinterfacetraffic with (ROWLOCK) (device,timecollected,interfaceid, ifinbps,ifinoctets,ifoutbps,ifoutoctets,interfacetype) VALUES "
            ' This text carries the SQL Server WITH (ROWLOCK) table hint, which MySQL does not
            ' accept, so the MySQL branch rebuilds the whole statement without it; the two value
            ' lists must stay identical.
            sql = sql & "(" & Device & "," & Timecollected & "," & interfaceid & "," & IfInbps & "," & IfInBytes & "," & Ifoutbps & "," & IfOutBytes & "," & InterfaceType & ")"

            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        ' No CommandTimeout is set here, so the provider default applies, unlike
                        ' the SQL Server path of SNMP_AddInterfaceTrafficAllCounters.
                        Using cmd As New SqlClient.SqlCommand
                            cmd.Connection = sqlConnection1
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Only the SQL Server error message has the failing statement text appended.
                    RaiseEvent LogDBError("SNMP_AddInterfaceTraffic : Writing data failed ", ex.ToString & " SQLString " & sql)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                sql = "INSERT INTO snmpinterfacetraffic (device,timecollected,interfaceid, ifinbps,ifinoctets,ifoutbps,ifoutoctets,interfacetype) VALUES "
                sql = sql & "(" & Device & "," & Timecollected & "," & interfaceid & "," & IfInbps & "," & IfInBytes & "," & Ifoutbps & "," & IfOutBytes & "," & InterfaceType & ")"
                Try
                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
                            cmd.Connection = sqlConnection1
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddInterfaceTraffic : Writing data failed ", ex.ToString)
                    Return False
                End Try
            Else
                ' Unlike the ServerStatistics writers, this method returns False for an unknown
                ' database type.
                Return False
            End If


        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_AddInterfaceTraffic ", ex.ToString)
            Return False
        Finally
            sql = Nothing
        End Try


    End Function

    ''' <summary>
    ''' Both branches write all counters plus loss and InterfaceType. Keep the column list and the
    ''' value list in the same order in each branch.
    ''' </summary>
    Public Function SNMP_AddInterfaceTrafficAllCounters(ByVal Device As Long, ByVal Timecollected As Long, ByVal interfaceid As Integer, ByVal IfInbps As ULong, ByVal IfInBytes As ULong, ByVal Ifoutbps As ULong, ByVal IfOutBytes As ULong, ByVal IfInUcastPkts As ULong, ByVal IfInNUcastPkts As ULong, ByVal IfInDiscards As Long, ByVal IfInErrors As Long, ByVal IfInUnknownProtos As Long, ByVal IfOutUcastPkts As ULong,
   ByVal IfOutNUcastPkts As ULong, ByVal IfOutDiscards As Long, ByVal IfOutErrors As Long, ByVal IfOutQLen As Long, ByVal IfLoss As Integer, ByVal InterfaceType As Integer) As Boolean
        ' The nineteen columns line up with nineteen values: IfInBytes and IfOutBytes feed
        ' ifinoctets and ifoutoctets, and IfLoss feeds loss. The ULong counters are written as
        ' their full decimal digits.
        Dim sql As String = ""

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                sql = "INSERT INTO snmpinterfacetraffic with (ROWLOCK) (device,timecollected,interfaceid, ifinbps,ifinoctets,ifoutbps,ifoutoctets,IfInUcastPkts, IfInNUcastPkts, "
                sql = sql & " IfInDiscards, IfInErrors, IfInUnknownProtos, IfOutUcastPkts, IfOutNUcastPkts, IfOutDiscards, IfOutErrors, IfOutQLen, loss, InterfaceType) VALUES "
                sql = sql & "(" & Device & "," & Timecollected & "," & interfaceid & "," & IfInbps & "," & IfInBytes & "," & Ifoutbps & "," & IfOutBytes & ","
                sql = sql & IfInUcastPkts & "," & IfInNUcastPkts & "," & IfInDiscards & "," & IfInErrors & "," & IfInUnknownProtos & ","
                sql = sql & IfOutUcastPkts & "," & IfOutNUcastPkts & "," & IfOutDiscards & "," & IfOutErrors & "," & IfOutQLen & ", " & IfLoss & "," & InterfaceType & ")"
                Try
                    Using sqlConnection1 As New SqlClient.SqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New SqlClient.SqlCommand
                            cmd.Connection = sqlConnection1
                            cmd.CommandText = sql
                            ' Only this SQL Server insert applies _SqlCommandTimeout; the MySQL
                            ' branch and the other writers in this file use the provider default.
                            cmd.CommandTimeout = _SqlCommandTimeout
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddInterfaceTrafficAllCounters : Writing data failed ", ex.ToString & " SQLString " & sql)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' Apart from the missing ROWLOCK hint, this is the same text as the SQL Server
                ' statement above.
                sql = "INSERT INTO snmpinterfacetraffic (device,timecollected,interfaceid, ifinbps,ifinoctets,ifoutbps,ifoutoctets,IfInUcastPkts, IfInNUcastPkts, "
                sql = sql & " IfInDiscards, IfInErrors, IfInUnknownProtos, IfOutUcastPkts, IfOutNUcastPkts, IfOutDiscards, IfOutErrors, IfOutQLen, loss, InterfaceType) VALUES "
                sql = sql & "(" & Device & "," & Timecollected & "," & interfaceid & "," & IfInbps & "," & IfInBytes & "," & Ifoutbps & "," & IfOutBytes & ","

                sql = sql & IfInUcastPkts & "," & IfInNUcastPkts & "," & IfInDiscards & "," & IfInErrors & "," & IfInUnknownProtos & ","
                sql = sql & IfOutUcastPkts & "," & IfOutNUcastPkts & "," & IfOutDiscards & "," & IfOutErrors & "," & IfOutQLen & ", " & IfLoss & "," & InterfaceType & ")"
                Try
                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)
                        sqlConnection1.Open()
                        Using cmd As New MySql.Data.MySqlClient.MySqlCommand
                            cmd.Connection = sqlConnection1
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_AddInterfaceTrafficAllCounters : Writing data failed ", ex.ToString)
                    Return False
                End Try
            Else
                ' An unknown database type writes nothing and returns False without raising
                ' LogDBError.
                Return False
            End If


        Catch ex As Exception
            ' This outer handler only sees failures outside the per-branch handlers, such as
            ' building the statement string.
            RaiseEvent LogDBError("SNMP_AddInterfaceTrafficAllCounters ", ex.ToString)
            Return False
        Finally
            sql = Nothing
        End Try


    End Function

End Class
