' Reads and writes device route and availability records in whichever database the class is set up
' for. Every public method branches on mDBDatabaseType into a SQL Server path using SqlClient and
' a MySQL path using MySqlClient. Each path opens its own connection from mConnectionsString and
' disposes it through Using. Route lookups bind only the device ID as a parameter and splice the
' numeric values into the SQL text, while the availability query and insert splice every value.
' Exceptions inside the Try blocks surface only through the LogDBError event, some only when
' DebugDBClass is set, and the caller receives False or Nothing.
Imports PelbeVel.mdGeneral
Imports System.Data.SqlClient

Imports PelbeVel
Imports MySql.Data.MySqlClient

Partial Public Class LogDB : Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Returns True when one or more stored routes match the device, destination, mask and
    ''' gateway. No match, an empty DeviceID, a query failure or an unknown database type all
    ''' return False. A False result therefore does not show whether the query
    ''' ran.
    ''' </summary>
    Public Function CheckIfExist_Asset_NET_IPv4Routes(DeviceID As String, Destination As Long, Netmask As Long, Gateway As Long) As Boolean

        Dim sqlString As String

        Dim result As New DataSet

        Try

            ' DeviceID is the one value bound through a command parameter, and a null or empty ID
            ' returns False before any connection is opened.
            If String.IsNullOrEmpty(DeviceID) Then Return False
            If String.IsNullOrEmpty(Destination) Then Return False
            If String.IsNullOrEmpty(Netmask) Then Return False
            If String.IsNullOrEmpty(Gateway) Then Return False


            ' This parses as (mDBDatabaseType = DatabaseType.MSSQL) = True. Every path in this
            ' branch returns, so the MySQL branch below runs only for other database types.
            If mDBDatabaseType = DatabaseType.MSSQL = True Then

                ' Only DeviceID goes through a parameter. The three Long values are concatenated
                ' as decimal text, so Destination 100, Netmask 255 and Gateway 0 give "... and
                ' Destination = 100 and Mask = 255 and Gateway = 0".
                sqlString = "Select DeviceID from Asset_NET_RouteTableIPv4 where DeviceID = @DeviceID and Destination = " & Destination & " and Mask = " & Netmask & " and Gateway = " & Gateway

                Try
                    Using Sqlconnection As New SqlConnection(mConnectionsString)

                        Sqlconnection.Open()

                        Using Sqlcommand As New SqlCommand(sqlString, Sqlconnection)

                            Sqlcommand.Parameters.AddWithValue("@DeviceID", DeviceID)

                            Using Sqldataadapter As New SqlDataAdapter

                                Sqldataadapter.SelectCommand = Sqlcommand
                                ' Fill adds one table holding the matching DeviceID rows. An empty
                                ' table means no match.
                                Sqldataadapter.Fill(result)

                                ' Two or more identical stored routes give True, the same as
                                ' one.
                                If result.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If

                            End Using

                        End Using

                    End Using


                Catch ex As Exception
                    ' SQL Server failures are always raised with the full exception text. MySQL
                    ' failures are raised with the message.
                    RaiseEvent LogDBError("CheckIfExist_Asset_NET_IPv4Routes : reading data failed ", ex.ToString)
                    Return False
                Finally
                    ' This runs after the Return value is already fixed, so clearing the local
                    ' reference does not change the result.
                    result = Nothing

                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL = True Then
                ' The statement text is the same as in the SQL Server branch, and MySqlCommand
                ' binds the @DeviceID name the same way.
                sqlString = "Select DeviceID from Asset_NET_RouteTableIPv4 where DeviceID = @DeviceID and Destination = " & Destination & " and Mask = " & Netmask & " and Gateway = " & Gateway

                Try
                    Using Myconnection As New MySqlConnection(mConnectionsString)

                        Myconnection.Open()

                        Using Mycommand As New MySqlCommand(sqlString, Myconnection)

                            Mycommand.Parameters.AddWithValue("@DeviceID", DeviceID)

                            Using Mydataadapter As New MySqlDataAdapter

                                Mydataadapter.SelectCommand = Mycommand
                                Mydataadapter.Fill(result)

                                If result.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If

                            End Using

                        End Using

                    End Using

                Catch ex As Exception
                    RaiseEvent LogDBError("CheckIfExist_Asset_NET_IPv4Routes", ex.Message)
                    Return False
                End Try
            End If

            ' This is reached only when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return False

        Catch ex As Exception

            ' Errors outside the inner Try blocks return False without raising LogDBError.
            Return False

        End Try


    End Function
    ''' <summary>
    ''' Loads every stored IPv4 route for one device into a list, one Asset_NET_RouteIPv4 per row,
    ''' in the order the database returns them. A device with no routes gives an empty list. An
    ''' empty DeviceID, a failure or an unknown database type give Nothing, so callers must check
    ''' for Nothing before iterating.
    ''' </summary>
    Public Function Get_Asset_NET_IPv4RoutesAsList(DeviceID As String) As List(Of Asset_NET_RouteIPv4)

        Dim sqlstring As String

        Dim result As New DataSet
        Dim myList As New List(Of Asset_NET_RouteIPv4)

        ' This check sits before the Try, so an empty ID returns Nothing without opening a
        ' connection or raising an event.
        If String.IsNullOrEmpty(DeviceID) = True Then Return Nothing

        Try


            If mDBDatabaseType = DatabaseType.MSSQL = True Then

                ' The column order fixes the row indexes used below: 0 DeviceID, 1 Name, 2
                ' Destination, 3 Mask, 4 Gateway, 5 Metric. Reordering this list means changing
                ' every row(n).
                sqlstring = "Select DeviceID, Name, Destination, Mask, Gateway, Metric from Asset_NET_RoutetableIPv4 where DeviceID = @DeviceID"

                Try
                    Using Sqlconnection As New SqlConnection(mConnectionsString)

                        Sqlconnection.Open()

                        Using Sqlcommand As New SqlCommand(sqlstring, Sqlconnection)

                            Sqlcommand.Parameters.AddWithValue("@DeviceID", DeviceID)

                            Using Sqldataadapter As New SqlDataAdapter

                                Sqldataadapter.SelectCommand = Sqlcommand
                                Sqldataadapter.Fill(result)

                                If IsNothing(result.Tables(0)) = False Then
                                    For Each row As DataRow In result.Tables(0).Rows

                                        If IsNothing(row) = False Then

                                            Dim _Route As New Asset_NET_RouteIPv4

                                            ' DeviceID is read with ToString and no DBNull check.
                                            ' Every other column falls back to empty text or 0
                                            ' when it is NULL.
                                            _Route.deviceID = row(0).ToString

                                            If IsDBNull(row(1)) = False Then
                                                _Route.Name = row(1).ToString
                                            Else
                                                _Route.Name = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                ' The Object value is assigned through Visual
                                                ' Basic's implicit conversion to the property type.
                                                ' A NULL destination becomes 0, so callers cannot
                                                ' tell it from a stored 0.
                                                _Route.Destination = row(2)
                                            Else
                                                _Route.Destination = 0
                                            End If
                                            If IsDBNull(row(3)) = False Then
                                                _Route.Netmask = row(3)
                                            Else
                                                _Route.Netmask = 0
                                            End If
                                            If IsDBNull(row(4)) = False Then
                                                _Route.Gateway = row(4)
                                            Else
                                                _Route.Gateway = 0
                                            End If
                                            If IsDBNull(row(5)) = False Then
                                                _Route.Metric = row(5)
                                            Else
                                                _Route.Metric = 0
                                            End If

                                            myList.Add(_Route)

                                        End If
                                    Next

                                    ' The list is returned even when the table has no rows, which
                                    ' gives an empty list rather than Nothing.
                                    Return myList

                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using


                Catch ex As Exception
                    ' SQL Server errors are always reported with the full exception text, and the
                    ' method then returns Nothing.
                    RaiseEvent LogDBError("Get_Asset_NET_IPv4RoutesAsList : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    result = Nothing

                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL = True Then
                ' The column order and the mapping match the SQL Server branch, so both paths
                ' build identical route objects from the same data.
                sqlstring = "Select DeviceID, Name, Destination, Mask, Gateway, Metric from Asset_NET_RoutetableIPv4 where DeviceID = @DeviceID"

                Try
                    Using Myconnection As New MySqlConnection(mConnectionsString)

                        Myconnection.Open()

                        Using Mycommand As New MySqlCommand(sqlstring, Myconnection)

                            Mycommand.Parameters.AddWithValue("@DeviceID", DeviceID)

                            Using Mydataadapter As New MySqlDataAdapter

                                Mydataadapter.SelectCommand = Mycommand
                                Mydataadapter.Fill(result)

                                If IsNothing(result.Tables(0)) = False Then
                                    For Each row As DataRow In result.Tables(0).Rows

                                        If IsNothing(row) = False Then

                                            Dim _Route As New Asset_NET_RouteIPv4

                                            _Route.deviceID = row(0).ToString

                                            If IsDBNull(row(1)) = False Then
                                                _Route.Name = row(1).ToString
                                            Else
                                                _Route.Name = ""
                                            End If
                                            If IsDBNull(row(2)) = False Then
                                                _Route.Destination = row(2)
                                            Else
                                                _Route.Destination = 0
                                            End If
                                            If IsDBNull(row(3)) = False Then
                                                _Route.Netmask = row(3)
                                            Else
                                                _Route.Netmask = 0
                                            End If
                                            If IsDBNull(row(4)) = False Then
                                                _Route.Gateway = row(4)
                                            Else
                                                _Route.Gateway = 0
                                            End If
                                            If IsDBNull(row(5)) = False Then
                                                _Route.Metric = row(5)
                                            Else
                                                _Route.Metric = 0
                                            End If

                                            myList.Add(_Route)
                                        End If
                                    Next

                                    Return myList

                                Else
                                    Return Nothing
                                End If

                            End Using

                        End Using

                    End Using

                Catch ex As Exception
                    ' MySQL errors reach LogDBError only when DebugDBClass is True. Otherwise the
                    ' method returns Nothing without reporting anything.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Get_Asset_NET_IPv4RoutesAsList", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If

            ' This is reached only for a database type other than MSSQL or MYSQL.
            Return Nothing

        Catch ex As Exception

            Return Nothing

        Finally
            ' The returned list is held by myList, so clearing result here does not affect it.
            result = Nothing

        End Try


    End Function
    ''' <summary>
    ''' Summarises one device's availability samples over a predefined report period, counting
    ''' samples with 0 and with 100 packet loss. The result carries the percent available, the
    ''' failed count, the total count and a derived success count. It is Nothing when the SQL Server
    ''' query fails or when the database type is unknown.
    ''' </summary>
    Public Function getAvailabilityByDevice(ByVal Device As String, TimeRange As PredefinedReportTime) As AvailabilityByDevice


        Dim datefrom As New ReportTime

        Dim msSQLstring As String = ""
        Dim myResult As AvailabilityByDevice = Nothing
        Dim result As New DataSet

        ' This call converts TimeRange into the TimeFrom and TimeTo bounds of the query. It sits
        ' outside the Try, so an exception from it reaches the caller.
        datefrom = mdSyslogFunctions.SetPredefinedReportTime(TimeRange, DateTime.MinValue)

        Try

            If mDBDatabaseType = DatabaseType.MSSQL = True Then

                ' The inner query counts the device's rows in the period. Avail counts packetloss
                ' 0, Loss counts packetloss 100, and Total counts every non-NULL packetloss, so a
                ' partial loss such as 40 counts only in Total. For example, 96 rows at 0, 3 at
                ' 100 and 1 at 40 give Avail % 96.00, Packet Loss 3 and Total Packets 100. BETWEEN
                ' includes both time bounds. NOLOCK lets the read go ahead without waiting on
                ' locks.
                msSQLstring = "select " &
                   "convert(DECIMAL(15,2),(avail * 100.00)/ total) as 'Avail %'," &
                    "Loss as 'Packet Loss'," &
                    vbTab & "Total as 'Total Packets' " &
                "From" & " " &
                        "(select" & " " &
                        "sum(case when packetloss = 0 then 1 else 0 end) as  'Avail'," &
                        "sum(case when packetloss = 100 then 1 else 0 end) as 'Loss'," &
                        "count(packetloss) as 'Total' " &
                    "from availability" & " " &
                            "with (NOLOCK) " &
                        "where timecollected between " & datefrom.TimeFrom.ToString & " and " & datefrom.TimeTo.ToString & " " &
                            "and device = " & INET_ATON(Device) & ") as abc "

                ' An aggregate with no GROUP BY yields exactly one row even when nothing matches.
                ' In that case the sums come back NULL, and the DBNull checks below turn them into
                ' 0.
                Try
                    Using Sqlconnection As New SqlConnection(mConnectionsString)
                        Sqlconnection.Open()

                        Using Sqlcommand As New SqlCommand(msSQLstring, Sqlconnection)

                            Using Sqldataadapter As New SqlDataAdapter

                                Sqldataadapter.SelectCommand = Sqlcommand
                                Sqldataadapter.Fill(result)

                                If IsNothing(result.Tables(0).Rows.Count) = False Then

                                    ' Only the first row is read, because the aggregate produces a
                                    ' single row.
                                    Dim row = result.Tables(0).Rows(0)

                                    myResult = New AvailabilityByDevice

                                    If IsDBNull(row(0)) = False Then
                                        myResult.AvailabilityPercent = row(0)
                                    Else
                                        myResult.AvailabilityPercent = 0
                                    End If

                                    If IsDBNull(row(1)) = False Then
                                        myResult.AvailabilityFailed = row(1)
                                    Else
                                        myResult.AvailabilityFailed = 0
                                    End If

                                    If IsDBNull(row(2)) = False Then
                                        myResult.TotalAvailability = row(2)
                                    Else
                                        myResult.TotalAvailability = 0
                                    End If

                                    ' Success is Total minus the 100-loss count, so it includes
                                    ' partial-loss rows. In the example above it is 100 - 3 = 97,
                                    ' while the percentage counts only the 96 loss-free rows.
                                    myResult.AvailabilitySuccess = myResult.TotalAvailability - myResult.AvailabilityFailed

                                    ' The requested range and device are stored on the result so
                                    ' it identifies its own query.
                                    myResult.TimeRange = TimeRange
                                    myResult.Device = Device

                                End If

                            End Using

                        End Using

                    End Using

                    ' This return sits outside the Using blocks, so the connection is already
                    ' closed when the result is returned.
                    Return myResult

                Catch ex As Exception
                    ' The failing SQL text is appended so the spliced time bounds and device value
                    ' appear in the report.
                    RaiseEvent LogDBError("getAvailabilityByDevice : reading data failed ", ex.ToString & " SQLString " & msSQLstring)
                    Return Nothing
                Finally
                    result = Nothing
                End Try

            End If

            'MariaDB
            If mDBDatabaseType = DatabaseType.MYSQL = True Then

                ' This is the MySQL form of the same aggregate. CONVERT takes the expression first
                ' and the type second, and there is no NOLOCK hint. The aliases and their meanings
                ' match the SQL Server branch.
                msSQLstring = "select " &
                   "convert((avail * 100.00)/ total, DECIMAL(15,2)) as 'Avail %'," &
                    "Loss as 'Packet Loss'," &
                    vbTab & "Total as 'Total Packets' " &
                "From" & " " &
                        "(select" & " " &
                        "sum(case when packetloss = 0 then 1 else 0 end) as  'Avail'," &
                        "sum(case when packetloss = 100 then 1 else 0 end) as 'Loss'," &
                        "count(packetloss) as 'Total' " &
                    "from availability" & " " &
                        "where timecollected between " & datefrom.TimeFrom.ToString & " and " & datefrom.TimeTo.ToString & " " &
                            "and device = " & INET_ATON(Device) & ") as abc "

                Try

                    Using Myconnection As New MySqlConnection(mConnectionsString)
                        Myconnection.Open()

                        Using Mycommand As New MySqlCommand(msSQLstring, Myconnection)

                            Using Mydataadapter As New MySqlDataAdapter

                                Mydataadapter.SelectCommand = Mycommand
                                Mydataadapter.Fill(result)

                                If IsNothing(result.Tables(0).Rows.Count) = False Then

                                    Dim row = result.Tables(0).Rows(0)

                                    myResult = New AvailabilityByDevice

                                    If IsDBNull(row(0)) = False Then
                                        myResult.AvailabilityPercent = row(0)
                                    Else
                                        myResult.AvailabilityPercent = 0
                                    End If

                                    If IsDBNull(row(1)) = False Then
                                        myResult.AvailabilityFailed = row(1)
                                    Else
                                        myResult.AvailabilityFailed = 0
                                    End If

                                    If IsDBNull(row(2)) = False Then
                                        myResult.TotalAvailability = row(2)
                                    Else
                                        myResult.TotalAvailability = 0
                                    End If

                                    myResult.AvailabilitySuccess = myResult.TotalAvailability - myResult.AvailabilityFailed

                                    myResult.TimeRange = TimeRange
                                    myResult.Device = Device

                                End If

                            End Using

                        End Using

                    End Using

                    Return myResult

                Catch ex As Exception
                    ' MySQL errors are reported only when DebugDBClass is True. The method returns
                    ' myResult, which is Nothing unless the failure happened after the result
                    ' object was created.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("getAvailabilityByDevice", ex.Message)
                    End If
                    Return myResult
                Finally
                    result = Nothing
                End Try
            End If

            ' This is reached only when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return Nothing


        Catch ex As Exception

            ' Both paths return Nothing, and the condition only decides whether the error is
            ' reported.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("getAvailabilityByDevice ", ex.ToString)
                Return Nothing
            End If

            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Writes one availability sample row for a device and returns True once the insert runs
    ''' without an exception. The arguments go into the VALUES list in column order: device,
    ''' timecollected, availmin, availavg, availmax, packetloss, availability, maintenance.
    ''' </summary>
    Public Function Availability_AddResponseTime(Device As Long, Timecollected As Long, AvailMin As Integer, AvailAvg As Integer, AvailMax As Integer, PacketLoss As Integer, Availability As Integer, Maintenance As Integer) As Boolean

        Dim myInsertStr As String
        Try


            ' The ROWLOCK table hint is SQL Server syntax, so this string is used only on the SQL
            ' Server path.
            myInsertStr = "INSERT INTO Availability with (ROWLOCK) (device,timecollected,availmin, availavg,availmax,packetloss,availability, maintenance) VALUES "

            ' For example, Device 5, Timecollected 1000, times 10, 12 and 15, loss 0, availability
            ' 1 and maintenance 0 give "(5,1000,10,12,15,0,1,0)". getAvailabilityByDevice later
            ' counts this packetloss value as 0 or 100.
            myInsertStr = myInsertStr + "(" & Device & "," & Timecollected & "," & AvailMin & "," & AvailAvg & "," & AvailMax &
                        "," & PacketLoss & "," & Availability & "," & Maintenance & ")"

            If mDBDatabaseType = DatabaseType.MSSQL = True Then
                Try
                    Using Sqlconnection As New SqlConnection(mConnectionsString)
                        Using Sqlcommand As New SqlCommand
                            ' The connection is opened before the command runs. The affected-row
                            ' count from ExecuteNonQuery is not checked, so True means only that
                            ' no exception occurred.
                            Sqlconnection.Open()
                            Sqlcommand.Connection = Sqlconnection
                            Sqlcommand.CommandText = myInsertStr
                            Sqlcommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception
                    ' The insert text is logged with the error so the failing values can be seen.
                    ' SQL Server failures are always reported.
                    RaiseEvent LogDBError("Availability_AddResponseTime : Writing data failed ", ex.ToString & " Sqlstring " & myInsertStr)
                    Return False
                End Try
            End If

            'MariaDB
            If mDBDatabaseType = DatabaseType.MYSQL = True Then
                ' This overwrites the SQL Server string built above with one that has no table
                ' hint.
                myInsertStr = "INSERT INTO Availability (device,timecollected,availmin, availavg,availmax,packetloss,availability, Maintenance) VALUES "

                myInsertStr = myInsertStr + "(" & Device & "," & Timecollected & "," & AvailMin & "," & AvailAvg & "," & AvailMax &
                    "," & PacketLoss & "," & Availability & "," & Maintenance & ")"

                Try
                    Using Myconnection As New MySqlConnection(mConnectionsString)
                        Myconnection.Open()
                        Using Mycommand As New MySqlCommand
                            Mycommand.Connection = Myconnection
                            Mycommand.CommandText = myInsertStr
                            Mycommand.ExecuteNonQuery()
                        End Using
                    End Using

                    Return True

                Catch ex As Exception
                    ' Unlike the SQL Server branch, this report does not include the statement
                    ' text.
                    RaiseEvent LogDBError("Availability_AddResponseTime : Writing data failed ", ex.ToString)
                    Return False
                End Try
            End If

        Catch Ex As Exception
            ' Only an exception outside the inner Try blocks ends up here. If the database type is
            ' neither MSSQL nor MYSQL, no branch runs and the function ends without a Return,
            ' which yields the Boolean default of False.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Availability_AddResponseTime ", Ex.ToString)
            End If
            Return False

        End Try

    End Function

End Class
