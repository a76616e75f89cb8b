' Persists and reads SNMP interface rows in the snmpinterfaces table on either Microsoft SQL
' Server or MySQL, chosen by the class field mDBDatabaseType. Every method builds one SQL
' statement, opens a fresh connection from mConnectionsString inside Using blocks, runs the
' statement, and disposes everything before returning. The update methods return a Boolean and
' report failures, plus some informational and debug messages, through the LogDBError event. The
' read methods wrap a filled DataSet in a pelbeVel.DataSetData. Statements are written in SQL
' Server form with a ROWLOCK table hint, which the MySQL branches strip before running; no method
' needs another to be called first.
Option Explicit On

Imports System.Data.SqlClient
Imports pelbeVel
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass


    '-----------------------------------------------------------------------------
    ' Interfaces START
    '-----------------------------------------------------------------------------

    Public Function SNMP_UpdateInterfaceAlias(Device As Long, NodeID As Long, IfAlias As String, InterfaceType As Integer) As Boolean _
        Implements mdInterface.LogDbClass.SNMP_UpdateInterfaceAlias

        ' Sets ifalias on the rows that match a device, node and interface type. The result is
        ' True once the statement runs, even when no row matched, because the affected-row count
        ' from ExecuteNonQuery is not checked; it is False on any exception. SQLString is declared
        ' outside the Try so the handlers can append it to their messages.
        Dim SQLString As String = ""
        Try

            ' Raised on every call, not only on error, so LogDBError listeners receive an
            ' informational entry for each alias change.
            RaiseEvent LogDBError("SNMP_UpdateInterfaceAlias : Info ", "Device " & CStr(Device) & " NodeID " & CStr(NodeID) & " Interface Alias " & IfAlias & " InterfaceType " & CStr(InterfaceType))

            ' The numeric keys are concatenated into the text, while the alias, which is free
            ' text, is bound as @IfAlias. Example: Device 12, NodeID 3, InterfaceType 1 gives "...
            ' where device = 12 and nodeid = 3 and InterfaceType = 1".
            SQLString = "Update snmpinterfaces with (ROWLOCK) set ifalias = @IfAlias where device = " & Device & " and nodeid = " & NodeID & " and InterfaceType = " & InterfaceType

            ' The two provider checks are separate Ifs, but the MSSQL branch always returns, so
            ' the MySQL branch runs only for MYSQL. If mDBDatabaseType matches neither value, no
            ' Return is reached and the Boolean function yields its default, False.
            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try
                    ' A new connection is opened for each call and is closed by End Using even
                    ' when ExecuteNonQuery throws, so no connection is held between calls.
                    Using sqlconn As New SqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New SqlCommand
                            sqlcmd.Connection = sqlconn
                            sqlcmd.CommandText = SQLString
                            ' If(IfAlias, "") turns Nothing into an empty string, so the column is
                            ' set to '' instead of being bound to a Nothing value.
                            sqlcmd.Parameters.AddWithValue("@IfAlias", If(IfAlias, ""))
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The inner Catch returns False itself and logs the full SQL text. The outer
                    ' Catch sees only exceptions thrown outside the two provider blocks.
                    RaiseEvent LogDBError("SNMP_UpdateInterfaceAlias : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using sqlconn As New MySqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New MySqlCommand
                            sqlcmd.Connection = sqlconn
                            ' Replace removes " with (ROWLOCK)" together with its leading space,
                            ' so "Update snmpinterfaces with (ROWLOCK) set ..." becomes "Update
                            ' snmpinterfaces set ...". MySQL does not accept the SQL Server table
                            ' hint. The SQL logged on failure still shows the hinted form.
                            sqlcmd.CommandText = SQLString.Replace(" with (ROWLOCK)", "")
                            ' The same @-prefixed parameter name works with MySqlCommand, so both
                            ' providers share one statement text apart from the hint.
                            sqlcmd.Parameters.AddWithValue("@IfAlias", If(IfAlias, ""))
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterfaceAlias : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try

            End If

        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_UpdateInterfaceAlias ", ex.ToString)
            Return False
        Finally
            ' Clearing the local does not change the Boolean already chosen by Return; it only
            ' drops the string reference.
            SQLString = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Sets ifAdminStatus for the rows of one device, node and interface type, following the same
    ''' pattern as the alias update. Every value here is numeric and concatenated, so no parameters
    ''' are bound. The method returns True once the statement executes, whether or not a row
    ''' matched.
    ''' </summary>
    Public Function SNMP_UpdateInterfaceAdminStatus(Device As Long, NodeID As Long, IfAdminStatus As Integer, InterfaceType As Integer) As Boolean _
        Implements mdInterface.LogDbClass.SNMP_UpdateInterfaceAdminStatus

        Dim SQLString As String = ""
        Try

            ' Like the alias update, this raises an informational LogDBError on every call.
            RaiseEvent LogDBError("SNMP_UpdateInterfaceAlias : Info ", "Device " & CStr(Device) & " NodeID " & CStr(NodeID) & " Interface IfAdminStatus " & CStr(IfAdminStatus) & " InterfaceType " & CStr(InterfaceType))

            ' Example: IfAdminStatus 2, Device 12, NodeID 3, InterfaceType 1 produces "Update
            ' snmpinterfaces with (ROWLOCK) set ifAdminStatus = 2 where device = 12 and nodeid = 3
            ' and InterfaceType = 1".
            SQLString = "Update snmpinterfaces with (ROWLOCK) set ifAdminStatus = " & IfAdminStatus & " where device = " & Device & " and nodeid = " & NodeID & " and InterfaceType = " & InterfaceType

            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try
                    Using sqlconn As New SqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New SqlCommand
                            sqlcmd.Connection = sqlconn
                            sqlcmd.CommandText = SQLString
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterfaceAdminStatus : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using sqlconn As New MySqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New MySqlCommand
                            sqlcmd.Connection = sqlconn
                            sqlcmd.CommandText = SQLString.Replace(" with (ROWLOCK)", "")
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterfaceAdminStatus : Writing data failed ", ex.ToString & "SQLString " & SQLString)
                    Return False
                End Try

            End If

        Catch ex As Exception
            RaiseEvent LogDBError("SNMP_UpdateInterfaceAlias ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Writes a full status snapshot for one interface: admin and operational status, speed, last
    ''' change, severity and text. The interface is identified by device, index and interface type.
    ''' The ifIndex argument is compared with the nodeid column, so it matches rows whose nodeid
    ''' equals that index.
    ''' </summary>
    Public Function SNMP_UpdateInterface_Status(Device As Long, ifIndex As Integer, AdminStatus As Integer, OperStatus As Integer, LastChange As Long, StatusText As String, StatusSeverity As Integer, InterfaceType As Integer, InterfaceSpeed As Long) As Boolean Implements mdInterface.LogDbClass.SNMP_UpdateInterface_Status
        Dim SQLString As String = ""
        Try


            ' LastChange passes through CheckSQLStr and is wrapped in single quotes, so
            ' iflastchange receives a quoted literal. StatusText, the only free-text value, is
            ' bound as @StatusText. Example: AdminStatus 1, OperStatus 2, InterfaceSpeed
            ' 1000000000 gives "set ifadminstatus = 1,ifoperstatus = 2,ifSpeed =
            ' 1000000000,iflastchange = '...'".
            SQLString = "Update snmpinterfaces with (ROWLOCK) set ifadminstatus = " & AdminStatus & ",ifoperstatus = " & OperStatus & ",ifSpeed = " & InterfaceSpeed & ",iflastchange = '" & CheckSQLStr(LastChange) & "',StatusSeverity = " & StatusSeverity & ",StatusText = @StatusText where device = " & Device & " and nodeid = " & ifIndex & " and interfacetype = " & InterfaceType

            ' The statement text is logged before execution only when DebugDBClassInterfaces is
            ' set. Unlike the two methods above, an ordinary call raises no informational event.
            If DebugDBClassInterfaces = True Then
                RaiseEvent LogDBError("SNMP_UpdateInterface_Status ", "SQL - : " & SQLString)
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try
                    Using sqlconn As New SqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New SqlCommand
                            sqlcmd.Connection = sqlconn
                            sqlcmd.CommandText = SQLString
                            ' A Nothing StatusText is stored as an empty string rather than bound
                            ' as a missing value.
                            sqlcmd.Parameters.AddWithValue("@StatusText", If(StatusText, ""))
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterface_Status : Writing data failed ", ex.ToString & " SQLString " & SQLString)
                    Return False
                End Try

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using sqlconn As New MySqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New MySqlCommand
                            sqlcmd.Connection = sqlconn
                            ' The ROWLOCK hint is stripped here, as in the other MySQL branches.
                            sqlcmd.CommandText = SQLString.Replace(" with (ROWLOCK)", "")
                            sqlcmd.Parameters.AddWithValue("@StatusText", If(StatusText, ""))
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterface_Status : Writing data failed ", ex.ToString & " SQLString " & SQLString)
                    Return False
                End Try

            End If

        Catch ex As Exception
            ' This outer handler logs unconditionally and returns False.
            RaiseEvent LogDBError("SNMP_UpdateInterface_Status ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Performs the same update as SNMP_UpdateInterface_Status, but selects rows by interface name
    ''' instead of nodeid. If several rows of one device and interface type share the name, all of
    ''' them are updated.
    ''' </summary>
    Public Function SNMP_UpdateInterface_StatusByIfName(Device As Long, ifName As String, AdminStatus As Integer, OperStatus As Integer, LastChange As Long, StatusText As String, StatusSeverity As Integer, InterfaceType As Integer, InterfaceSpeed As Long) As Boolean Implements mdInterface.LogDbClass.SNMP_UpdateInterface_StatusByIfName


        Dim SQLString As String = ""
        Try


            ' Both ifName and StatusText are bound as parameters because they are free text.
            ' Everything else is concatenated, as in the index-based version.
            SQLString = "Update snmpinterfaces with (ROWLOCK) set ifadminstatus = " & AdminStatus & ",ifoperstatus = " & OperStatus & ",ifSpeed = " & InterfaceSpeed & ",iflastchange = '" & CheckSQLStr(LastChange) & "',StatusSeverity = " & StatusSeverity & ",StatusText = @StatusText where device = " & Device & " and ifname = @ifName and interfacetype = " & InterfaceType

            If DebugDBClassInterfaces = True Then
                RaiseEvent LogDBError("SNMP_UpdateInterface_StatusByIfName ", "SQL - : " & SQLString)
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try
                    Using sqlconn As New SqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New SqlCommand
                            sqlcmd.Connection = sqlconn
                            sqlcmd.CommandText = SQLString
                            sqlcmd.Parameters.AddWithValue("@StatusText", If(StatusText, ""))
                            ' The parameters are added in a different order from where they appear
                            ' in the text. Both providers match @-named parameters by name, so the
                            ' order does not matter.
                            sqlcmd.Parameters.AddWithValue("@ifName", If(ifName, ""))
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterface_StatusByIfName : Writing data failed ", ex.ToString & " SQLString " & SQLString)
                    Return False
                End Try

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using sqlconn As New MySqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New MySqlCommand
                            sqlcmd.Connection = sqlconn
                            sqlcmd.CommandText = SQLString.Replace(" with (ROWLOCK)", "")
                            sqlcmd.Parameters.AddWithValue("@StatusText", If(StatusText, ""))
                            sqlcmd.Parameters.AddWithValue("@ifName", If(ifName, ""))
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterface_StatusByIfName : Writing data failed ", ex.ToString & " SQLString " & SQLString)
                    Return False
                End Try

            End If

        Catch ex As Exception
            ' Unlike the sibling methods, this outer handler logs only when DebugDBClass is set.
            ' Otherwise such an exception shows only as the False result.
            If DebugDBClass Then
                RaiseEvent LogDBError("SNMP_UpdateInterface_StatusByIfName ", ex.ToString)
            End If

            Return False
        Finally
            SQLString = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Stores the latest inbound and outbound rates for one interface, keyed like
    ''' SNMP_UpdateInterface_Status: by device, by ifIndex compared with nodeid, and by interface
    ''' type. Both rates are Long, so values above Integer range (2147483647) are written in full.
    ''' </summary>
    Public Function SNMP_UpdateInterface_ifInbps_ifOutbps(Device As Long, ifIndex As Integer, InterfaceType As Integer, ifInbps As Long, ifOutbps As Long) As Boolean Implements mdInterface.LogDbClass.SNMP_UpdateInterface_ifInbps_ifOutbps
        Dim SQLString As String = ""
        Try


            ' Example: ifInbps 1500, ifOutbps 3000, Device 12, ifIndex 3, InterfaceType 1 gives
            ' "Update snmpinterfaces with (ROWLOCK) set ifinbps = 1500,ifoutbps = 3000 where
            ' device = 12 and nodeid = 3 and interfacetype = 1".
            SQLString = "Update snmpinterfaces with (ROWLOCK) set ifinbps = " & ifInbps & ",ifoutbps = " & ifOutbps & " where device = " & Device & " and nodeid = " & ifIndex & " and interfacetype = " & InterfaceType

            If DebugDBClassInterfaces = True Then
                RaiseEvent LogDBError("SNMP_UpdateInterface_ifInbps_ifOutbps ", "SQL - : " & SQLString)
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then

                Try
                    Using sqlconn As New SqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New SqlCommand
                            sqlcmd.Connection = sqlconn
                            sqlcmd.CommandText = SQLString
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterface_ifInbps_ifOutbps : Writing data failed ", ex.ToString & " SQLString " & SQLString)
                    Return False
                End Try

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Try
                    Using sqlconn As New MySqlConnection(mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New MySqlCommand
                            sqlcmd.Connection = sqlconn
                            sqlcmd.CommandText = SQLString.Replace(" with (ROWLOCK)", "")
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMP_UpdateInterface_ifInbps_ifOutbps : Writing data failed ", ex.ToString & " SQLString " & SQLString)
                    Return False
                End Try

            End If

        Catch ex As Exception
            ' Logged unconditionally, like the status-by-index method.
            RaiseEvent LogDBError("SNMP_UpdateInterface_ifInbps_ifOutbps ", ex.ToString)
            Return False
        Finally
            SQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns every interface row of one device, ordered by nodeid, wrapped in a
    ''' pelbeVel.DataSetData. Failures are handled differently per provider. On MSSQL a read failure
    ''' is logged and yields Nothing. On MySQL it yields the DataSetData created at the start and is
    ''' logged only under DebugDBClassInterfaces. An unknown provider yields Nothing. Callers need
    ''' to test for both Nothing and Status.
    ''' </summary>
    Public Function SNMPgetAllInterfacesByDevice(Device As Long) As pelbeVel.DataSetData Implements mdInterface.LogDbClass.SNMPgetAllInterfacesByDevice

        Dim SQLString As String = ""
        ' The adapter fills DSdata, which is then assigned to dataset1.Data. dataset1 is the
        ' object handed back to the caller.
        Dim DSdata As New DataSet

        Dim dataset1 As New pelbeVel.DataSetData
        Try

            If Me.mDBDatabaseType = DatabaseType.MSSQL Then

                ' The column aliases become the DataTable column names that callers read, such as
                ' "Speed (bps)" or "Administrative Status". nodeid is selected twice, once under
                ' its own name and once as "Interface ID". The device filter is concatenated as a
                ' number.
                SQLString = "Select nodeid, ifdescr as 'Description',ifname as 'Name', ifalias as 'Alias', nodeid as 'Interface ID', iftype as 'Interface Type', ifmtu as 'MTU Size',ifspeed as 'Speed (bps)', ifphysaddress as 'Physical Address', ifadminstatus as 'Administrative Status', ifoperstatus as 'Operational Status',iflastchange as 'Last Change', StatusSeverity, StatusText, InterfaceType, CollectStats, ifInbps, ifOutbps, device from snmpinterfaces where device = " & Device & " order by nodeid asc"

                Try

                    Using sqlconn As New SqlConnection(Me.mConnectionsString)
                        sqlconn.Open()

                        ' The adapter uses this command as its SelectCommand. Fill runs it on the
                        ' already-open connection and leaves the connection open, so the outer
                        ' Using still closes it.
                        Using sqlcmd As New SqlCommand(SQLString, sqlconn)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = sqlcmd
                                ' Fill adds the result as the DataSet's first table, which is why
                                ' Tables(0) is read next. When no rows match, the table is still
                                ' created, with its columns and no rows.
                                da.Fill(DSdata)

                                ' Rows.Count is an Integer, so IsNothing on it is False and this
                                ' block runs after every successful Fill. A device with no
                                ' interfaces therefore returns Status True and "Data Retrieved"
                                ' with an empty table.
                                If IsNothing(DSdata.Tables(0).Rows.Count) = False Then

                                    dataset1.Data = DSdata
                                    dataset1.Status = True
                                    dataset1.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using

                    ' The return value is taken here. Setting dataset1 to Nothing in Finally
                    ' afterwards does not change what the caller receives.
                    Return dataset1

                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByDevice : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    ' The MSSQL read path returns Nothing on failure, after logging the exception
                    ' with the SQL text.
                    Return Nothing

                End Try

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' The text is identical to the MSSQL query; both engines accept single-quoted
                ' column aliases, so callers see the same column names from either provider.
                SQLString = "Select nodeid, ifdescr as 'Description',ifname as 'Name', ifalias as 'Alias', nodeid as 'Interface ID', iftype as 'Interface Type', ifmtu as 'MTU Size',ifspeed as 'Speed (bps)', ifphysaddress as 'Physical Address', ifadminstatus as 'Administrative Status', ifoperstatus as 'Operational Status',iflastchange as 'Last Change', StatusSeverity, StatusText, InterfaceType, CollectStats, ifInbps, ifOutbps, device from snmpinterfaces where device = " & Device & " order by nodeid asc"

                Try
                    Using sqlconn As New MySqlConnection(mConnectionsString)
                        sqlconn.Open()
                        Using sqlcmd As New MySqlCommand(SQLString, sqlconn)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = sqlcmd
                                da.Fill(DSdata)

                                If IsNothing(DSdata.Tables(0).Rows.Count) = False Then

                                    dataset1.Data = DSdata
                                    dataset1.Status = True
                                    dataset1.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using

                    Return dataset1

                Catch ex As Exception
                    ' Only ex.Message is logged, and only under DebugDBClassInterfaces. MySQL read
                    ' errors are therefore silent by default.
                    If DebugDBClassInterfaces Then
                        RaiseEvent LogDBError("SNMPgetAllInterfacesByDevice", ex.Message)
                    End If
                    ' Returns the fresh DataSetData instead of Nothing, so callers must check
                    ' Status rather than rely on a Nothing result.
                    Return dataset1

                End Try
            End If

            ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return Nothing

        Catch ex As Exception
            ' Both paths return Nothing; the flag controls only whether the exception is logged.
            If DebugDBClass Then
                RaiseEvent LogDBError("SNMPgetAllInterfacesByDevice", ex.ToString)
                Return Nothing
            End If
            Return Nothing
        Finally
            ' These assignments run after the Return value has been fixed, so they release local
            ' references without affecting the returned object.
            dataset1 = Nothing
            DSdata = Nothing
            SQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs exactly the same query, with the same columns, filter and ordering, as
    ''' SNMPgetAllInterfacesByDevice. That includes ifInbps, ifOutbps and CollectStats. It follows
    ''' the same per-provider return rules; only the event labels differ.
    ''' </summary>
    Public Function SNMPgetAllInterfacesByDeviceWithStats(Device As Long) As pelbeVel.DataSetData Implements mdInterface.LogDbClass.SNMPgetAllInterfacesByDeviceWithStats
        Dim SQLString As String = ""
        Dim DSdata As New DataSet

        Dim dataset1 As New pelbeVel.DataSetData
        Try

            If Me.mDBDatabaseType = DatabaseType.MSSQL Then

                SQLString = "Select nodeid, ifdescr as 'Description',ifname as 'Name', ifalias as 'Alias', nodeid as 'Interface ID', iftype as 'Interface Type', ifmtu as 'MTU Size',ifspeed as 'Speed (bps)', ifphysaddress as 'Physical Address', ifadminstatus as 'Administrative Status', ifoperstatus as 'Operational Status',iflastchange as 'Last Change', StatusSeverity, StatusText, InterfaceType, CollectStats, ifInbps, ifOutbps, device from snmpinterfaces where device = " & Device & " order by nodeid asc"

                Try

                    Using sqlconn As New SqlConnection(Me.mConnectionsString)
                        sqlconn.Open()

                        Using sqlcmd As New SqlCommand(SQLString, sqlconn)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = sqlcmd
                                da.Fill(DSdata)

                                ' As in the sibling method, this block runs after every successful
                                ' Fill, including when no rows match.
                                If IsNothing(DSdata.Tables(0).Rows.Count) = False Then

                                    dataset1.Data = DSdata
                                    dataset1.Status = True
                                    dataset1.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using

                    Return dataset1

                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetAllInterfacesByDeviceWithStats : reading data failed ", ex.ToString & " SQLString " & SQLString)
                    ' On MSSQL a read failure gives Nothing, after the exception and SQL text are
                    ' logged.
                    Return Nothing

                End Try

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                SQLString = "Select nodeid, ifdescr as 'Description',ifname as 'Name', ifalias as 'Alias', nodeid as 'Interface ID', iftype as 'Interface Type', ifmtu as 'MTU Size',ifspeed as 'Speed (bps)', ifphysaddress as 'Physical Address', ifadminstatus as 'Administrative Status', ifoperstatus as 'Operational Status',iflastchange as 'Last Change', StatusSeverity, StatusText, InterfaceType, CollectStats, ifInbps, ifOutbps, device from snmpinterfaces where device = " & Device & " order by nodeid asc"

                Try
                    Using sqlconn As New MySqlConnection(mConnectionsString)
                        sqlconn.Open()
                        Using sqlcmd As New MySqlCommand(SQLString, sqlconn)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = sqlcmd
                                da.Fill(DSdata)

                                If IsNothing(DSdata.Tables(0).Rows.Count) = False Then

                                    dataset1.Data = DSdata
                                    dataset1.Status = True
                                    dataset1.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using

                    Return dataset1

                Catch ex As Exception
                    If DebugDBClassInterfaces Then
                        RaiseEvent LogDBError("SNMPgetAllInterfacesByDeviceWithStats", ex.Message)
                    End If
                    ' On MySQL a read failure gives the unfilled DataSetData, logged only under
                    ' DebugDBClassInterfaces.
                    Return dataset1

                End Try
            End If

            ' Reached only for a provider type other than MSSQL or MYSQL.
            Return Nothing

        Catch ex As Exception
            If DebugDBClass Then
                RaiseEvent LogDBError("SNMPgetAllInterfacesByDeviceWithStats", ex.ToString)
                Return Nothing
            End If
            Return Nothing
        Finally
            dataset1 = Nothing
            DSdata = Nothing
            SQLString = Nothing
        End Try

    End Function



End Class
