' Stores and reads IP network ranges, and addresses learned from a DNS cache, on either SQL Server
' or MySQL; mDBDatabaseType picks the branch on every call. Each method opens its own connection
' from mConnectionsString, runs one statement and closes it, so no connection or transaction is
' shared between calls. Addresses are held in the database as integers: they are converted with
' INET_ATON on the way in and turned back into dotted text by inet_ntoa when read. Failures are
' reported through the LogDBError event and become False, Nothing or a status object rather than
' exceptions for the caller.
Imports System.Data.SqlClient
Imports fgLogging.fgUDPLogging
Imports MySql.Data.MySqlClient
Imports PelbeVel
Imports PelbeVel.General



Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Inserts one ipaddresslocal row built from the DNS cache fields of a DbQueueData and returns
    ''' True on success. A Nothing MAC address is stored as an empty string. If mDBDatabaseType
    ''' matches neither engine, no branch runs and the function ends with the Boolean default,
    ''' False.
    ''' </summary>
    Public Function CreateIPFromDNSCache(indata As DbQueueData) As Boolean

        Dim sqlstring As String

        sqlstring = Nothing

        ' A Nothing argument is reported through LogDBError but still returns True, so a caller
        ' that only reacts to False treats it as done.
        If IsNothing(indata) Then
            RaiseEvent LogDBError("CreateIPFromDNSCache : indata is Null ", "")
            Return True
        End If

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                sqlstring = "insert into ipaddresslocal (ipaddress,dnsname, macaddress,inittime) values(@ipaddress, @dnsname, @macaddress, @inittime)"
                ' On SQL Server a failure returns False without raising LogDBError; only the MySQL
                ' branch below reports the exception message.
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()
                        ' The adapter only holds the command; ExecuteNonQuery runs it directly, so
                        ' no DataSet or Update call takes part.
                        Using da As New SqlDataAdapter
                            da.InsertCommand = New SqlCommand(sqlstring, conn)
                            da.InsertCommand.Parameters.AddWithValue("@ipaddress", indata.DNSCacheIPAddress)
                            ' A single space is put in front of the names, so "host.lan" is stored
                            ' as " host.lan"; code that compares dnsname values has to allow for
                            ' it.
                            da.InsertCommand.Parameters.AddWithValue("@dnsname", " " & indata.DNSNames)
                            da.InsertCommand.Parameters.AddWithValue("@macaddress", If(indata.DNSCacheMacAddress, ""))
                            da.InsertCommand.Parameters.AddWithValue("@inittime", indata.DNSCacheInitTime)
                            da.InsertCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlstring = "insert into ipaddresslocal (ipaddress,dnsname,macaddress,inittime) values(@ipaddress, @dnsname, @macaddress, @inittime)"
                Try
                    Using conn As New MySqlConnection(mConnectionsString)
                        conn.Open()
                        Using da As New MySqlDataAdapter
                            da.InsertCommand = New MySqlCommand(sqlstring, conn)
                            da.InsertCommand.Parameters.AddWithValue("@ipaddress", indata.DNSCacheIPAddress)
                            da.InsertCommand.Parameters.AddWithValue("@dnsname", " " & indata.DNSNames)
                            da.InsertCommand.Parameters.AddWithValue("@macaddress", If(indata.DNSCacheMacAddress, ""))
                            da.InsertCommand.Parameters.AddWithValue("@inittime", indata.DNSCacheInitTime)
                            da.InsertCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("WriteIPFromDNSCache ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Reached only by exceptions that the inner branch handlers do not catch, and logged,
            ' with the SQL text appended, only when DebugDBClass is set.
            If DebugDBClass Then RaiseEvent LogDBError("CreateIPFromDNSCache ", ex.ToString & " sqlString " & sqlstring)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds one row to IPNETS from dotted addresses for the device and for both range bounds, plus
    ''' a free-text description. Returns True on success, and False after raising LogDBError on
    ''' failure.
    ''' </summary>
    Public Function CreateIPnetRange(device As String, IPNetDescription As String, IPnetStart As String, IPnetEnd As String) As Boolean
        Dim sqlstring As String

        ' This line runs before the Try, so the VB INET_ATON is called on all three addresses even
        ' on MySQL, where the string is replaced below; anything INET_ATON raises here reaches the
        ' caller. Only the description is passed as a parameter on SQL Server.
        sqlstring = "INSERT INTO IPNETS (device,description,ipnetstart,ipnetend) VALUES ('" & INET_ATON(device) & "',@description,'" & INET_ATON(IPnetStart) & "','" & INET_ATON(IPnetEnd) & "')"

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using cmd As New SqlCommand
                            cmd.Connection = conn
                            cmd.CommandText = sqlstring
                            cmd.Parameters.AddWithValue("@description", If(IPNetDescription, ""))
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateIPnetRange : Writing data failed ", ex.ToString)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlstring = "INSERT INTO IPNETS (device,description,ipnetstart,ipnetend) VALUES (INET_ATON(@device),@description,INET_ATON(@ipnetstart),INET_ATON(@ipnetend))"
                Try
                    Using conn As New MySqlConnection(mConnectionsString)
                        conn.Open()
                        Using cmd As New MySqlCommand
                            cmd.Connection = conn
                            cmd.CommandText = sqlstring
                            cmd.Parameters.AddWithValue("@device", If(device, ""))
                            cmd.Parameters.AddWithValue("@description", If(IPNetDescription, ""))
                            cmd.Parameters.AddWithValue("@ipnetstart", If(IPnetStart, ""))
                            cmd.Parameters.AddWithValue("@ipnetend", If(IPnetEnd, ""))
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True

                Catch ex As Exception
                    RaiseEvent LogDBError("CreateIPnetRange : Writing data failed ", ex.ToString)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Handles only exceptions from outside the two branch handlers; both of those already
            ' log and return False themselves.
            RaiseEvent LogDBError("CreateIPnetRange ", ex.ToString)
            Return False
        Finally
            sqlstring = ""
        End Try

    End Function

    ''' <summary>
    ''' Rewrites the device, description and both bounds of the IPNETS row whose ipnetid equals
    ''' indata.IPnetID. The affected-row count is ignored, so an ID with no row still returns True.
    ''' Unlike CreateIPFromDNSCache, a Nothing argument returns False here.
    ''' </summary>
    Public Function UpdateIPNetRange(indata As ReportInternIPData) As Boolean

        Dim sqlstring As String

        sqlstring = ""

        If IsNothing(indata) Then
            RaiseEvent LogDBError("UpdateIPFromDNSCache : indata is Null ", "")
            Return False
        End If

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Both engines convert the device and bounds with the VB INET_ATON and put those
                ' numbers and the ID into the SQL text; only the description is a parameter. On
                ' MySQL the numbers therefore come from this function, not from the server
                ' INET_ATON used by CreateIPnetRange.
                sqlstring = "update ipnets set device = " & INET_ATON(indata.Device) & ", description = @description, ipnetstart = " & INET_ATON(indata.IPnetStart) & ", ipnetend = " & INET_ATON(indata.IPnetEnd) & " where ipnetid = " & indata.IPnetID
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()
                        ' The UPDATE sits in InsertCommand only as a holder for the command;
                        ' ExecuteNonQuery runs it directly.
                        Using da As New SqlDataAdapter
                            da.InsertCommand = New SqlCommand(sqlstring, conn)
                            da.InsertCommand.Parameters.AddWithValue("@description", If(indata.Desctription, ""))
                            da.InsertCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateIPNetRange - writing data MSSQL", ex.Message)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlstring = "update ipnets set device = " & INET_ATON(indata.Device) & ", description = @description, ipnetstart = " & INET_ATON(indata.IPnetStart) & ", ipnetend = " & INET_ATON(indata.IPnetEnd) & " where ipnetid = " & indata.IPnetID
                Try
                    Using conn As New MySqlConnection(mConnectionsString)
                        conn.Open()
                        Using cmd As New MySqlDataAdapter

                            cmd.InsertCommand = New MySqlCommand(sqlstring, conn)
                            cmd.InsertCommand.Parameters.AddWithValue("@description", If(indata.Desctription, ""))
                            cmd.InsertCommand.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateIPNetRange - writing data Mysql ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            RaiseEvent LogDBError("UpdateIPNetRange ", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the ranges of one device as a DataSetData whose Data is a DataSet meant for display:
    ''' ipnetid, then columns named 'Description', 'IP Range Start' and 'IP Range end', with the
    ''' bounds turned back into dotted text by inet_ntoa on the server. Errors give Status False
    ''' with the full exception text in StatusText; an unknown engine, or an exception outside the
    ''' branches, gives Nothing.
    ''' </summary>
    Public Function GetIPNetRangesFromDevice(device As String) As DataSetData
        Dim sqlstring As String = ""
        Dim ds As New DataSet()
        Dim ret As New PelbeVel.DataSetData()

        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' On SQL Server the device is converted in VB and put into the text, and
                ' dbo.inet_ntoa has to exist as a function in the database for the query to run.
                sqlstring = "Select ipnetid, description as 'Description', dbo.inet_ntoa(ipnetstart) as 'IP Range Start', dbo.inet_ntoa(ipnetend) as 'IP Range end' from ipnets where device = " & INET_ATON(device)

                Dim conn As New SqlClient.SqlConnection(mConnectionsString)

                Try
                    conn.Open()
                    Dim MyCommand As New SqlCommand(sqlstring, conn)
                    Dim MyDataAdapter As New SqlDataAdapter()
                    MyDataAdapter.SelectCommand = MyCommand

                    MyDataAdapter.Fill(ds)

                    ' Rows.Count is an Integer and is never Nothing, so this branch is taken even
                    ' for zero rows; callers get Status True and have to look at the table itself
                    ' to see that it is empty.
                    If Not IsNothing(ds.Tables(0).Rows.Count) Then
                        ret.Data = ds
                        ret.Status = True
                    Else
                        ret.Status = False
                        ret.StatusText = "Could not find any IP net !!!"
                    End If

                    ' The connection is not wrapped in Using, so it is closed here and again in
                    ' the Catch, which releases it on both success and failure.
                    conn.Close()
                    Return ret
                Catch ex As Exception
                    ' Logged only when DebugDBClass is set; StatusText still carries the error
                    ' either way.
                    If DebugDBClass Then RaiseEvent LogDBError("getIPNetRangeFromDevice", ex.ToString & " sqlString " & sqlstring)
                    If Not IsNothing(conn) Then conn.Close()
                    ret.Status = False
                    ret.StatusText = "Error in getIPNetRangesFromDevice " & ex.ToString
                    Return ret
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' MySQL matches the device with inet_aton(@device) on the server, so the device
                ' string is sent exactly as given.
                sqlstring = "Select ipnetid, description as 'Description', inet_ntoa(ipnetstart) as 'IP Range Start', inet_ntoa(ipnetend) as 'IP Range end' from ipnets where device = inet_aton(@device)"

                Dim conn As New MySqlConnection(mConnectionsString)

                Try
                    conn.Open()
                    Dim MyCommand As New MySqlCommand(sqlstring, conn)
                    MyCommand.Parameters.AddWithValue("@device", If(device, ""))
                    Dim MyDataAdapter As New MySqlDataAdapter()
                    MyDataAdapter.SelectCommand = MyCommand

                    MyDataAdapter.Fill(ds)

                    If Not IsNothing(ds.Tables(0).Rows.Count) Then
                        ret.Data = ds
                        ret.Status = True
                    Else
                        ret.Status = False
                        ret.StatusText = "Could not find any IP net !!!"
                    End If

                    conn.Close()
                    Return ret
                Catch ex As Exception
                    If DebugDBClass Then RaiseEvent LogDBError("getIPNetRangeFromDevice", ex.Message)
                    If Not IsNothing(conn) Then conn.Close()
                    ret.Status = False
                    ret.StatusText = "Error in getIPNetRangesFromDevice " & ex.ToString
                    Return ret
                End Try

            End If

            ' Reached only when mDBDatabaseType matches neither engine.
            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function GetAllIPNetRanges() As ReportIPnetCollection
        Dim sqlstring As String = ""
        Dim ds As New DataSet()
        Dim ret As New ReportIPnetCollection()

        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then


                sqlstring = "Select ipnetid, description, dbo.inet_ntoa(device), dbo.inet_ntoa(ipnetstart), dbo.inet_ntoa(ipnetend) from ipnets order by ipnetstart"

                Dim myCommand As New SqlCommand

                Dim conn As New SqlClient.SqlConnection(mConnectionsString)
                Try

                    If Not IsNothing(conn) Then
                        conn.Open()

                        Dim MyCommand2 As New SqlCommand(sqlstring, conn)
                        Dim MyDataAdapter As New SqlDataAdapter()
                        MyDataAdapter.SelectCommand = MyCommand2

                        MyDataAdapter.Fill(ds)

                        If Not IsNothing(ds.Tables(0).Rows.Count) Then
                            ' Columns are read by position: 0 id, 1 description, 2 device, 3
                            ' start, 4 end. Both queries list description before device, so
                            ' reordering either select list means changing these indexes too.
                            For Each row As DataRow In ds.Tables(0).Rows
                                Dim retdata As New PelbeVel.ReportInternIPData
                                retdata.IPnetID = CType(row(0), Integer)
                                retdata.Device = row(2)
                                retdata.Desctription = row(1)
                                retdata.IPnetStart = row(3)
                                retdata.IPnetEnd = row(4)

                                ret.IPnetRanges.Add(retdata)
                            Next
                        End If
                        conn.Close()
                        Return ret
                    End If

                Catch ex As Exception
                    ' After an SQL Server error the code logs it, leaves this If, skips the MySQL
                    ' branch and ends at the Return Nothing further down.
                    If Not IsNothing(conn) Then conn.Close()
                    RaiseEvent LogDBError("GetAllIPNetRanges : reading data failed ", ex.Message)
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                sqlstring = "Select ipnetid, description as 'Description', inet_ntoa(device) as 'Device', inet_ntoa(ipnetstart) as 'IP Range Start', inet_ntoa(ipnetend) as 'IP Range end' from ipnets"

                Dim conn As New MySqlConnection(mConnectionsString)

                Try
                    conn.Open()
                    Dim MyCommand As New MySqlCommand(sqlstring, conn)
                    Dim MyDataAdapter As New MySqlDataAdapter()
                    MyDataAdapter.SelectCommand = MyCommand

                    MyDataAdapter.Fill(ds)

                    If Not IsNothing(ds.Tables(0).Rows.Count) Then
                        ' The column aliases in the MySQL query have no effect here, because
                        ' fields are read by position, as in the SQL Server branch.
                        For Each row As DataRow In ds.Tables(0).Rows
                            Dim retdata As New PelbeVel.ReportInternIPData
                            retdata.IPnetID = CType(row(0), Integer)
                            retdata.Device = row(2)
                            retdata.Desctription = row(1)
                            retdata.IPnetStart = row(3)
                            retdata.IPnetEnd = row(4)
                            ret.IPnetRanges.Add(retdata)
                        Next
                    Else
                        ret = Nothing
                    End If

                    conn.Close()
                    Return ret
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllIPNetRanges : reading data failed ", ex.Message)
                    If Not IsNothing(conn) Then conn.Close()
                    ' On a MySQL failure Nothing is returned, as after an MSSQL failure.
                    Return Nothing
                End Try

            End If

            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fetches one IPNETS row by its ID and returns it as a ReportInternIPData with dotted-text
    ''' addresses. The Integer ID is put straight into the query text. With no matching row, a new,
    ''' unfilled ReportInternIPData is returned rather than Nothing; errors return Nothing.
    ''' </summary>
    Public Function GetIPNetRangeByID(IPNetID As Integer) As ReportInternIPData
        Dim sqlstring As String = ""
        Dim ds As New DataSet()
        Dim ret As New ReportIPnetCollection()

        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then

                sqlstring = "Select ipnetid, description, dbo.inet_ntoa(device), dbo.inet_ntoa(ipnetstart), dbo.inet_ntoa(ipnetend) from ipnets where ipnetid = " & IPNetID

                Dim myCommand As New SqlCommand

                Dim conn As New SqlClient.SqlConnection(mConnectionsString)
                Try

                    If Not IsNothing(conn) Then
                        conn.Open()

                        Dim MyCommand2 As New SqlCommand(sqlstring, conn)
                        Dim MyDataAdapter As New SqlDataAdapter()
                        MyDataAdapter.SelectCommand = MyCommand2

                        MyDataAdapter.Fill(ds)

                        Dim retdata As New PelbeVel.ReportInternIPData
                        If Not IsNothing(ds.Tables(0).Rows.Count) Then

                            ' Each returned row overwrites the same retdata, so if several rows
                            ' came back the last one would be the one returned.
                            For Each row As DataRow In ds.Tables(0).Rows

                                retdata.IPnetID = CType(row(0), Integer)
                                retdata.Device = row(2)
                                retdata.Desctription = row(1)
                                retdata.IPnetStart = row(3)
                                retdata.IPnetEnd = row(4)

                            Next

                        End If

                        conn.Close()

                        Return retdata

                    End If

                Catch ex As Exception
                    ' An SQL Server error is logged whether or not DebugDBClass is set, and then
                    ' falls through to the Return Nothing at the end.
                    If Not IsNothing(conn) Then conn.Close()
                    RaiseEvent LogDBError("GetAllIPNetRanges : reading data failed ", ex.Message)
                End Try

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                sqlstring = "Select ipnetid, description as 'Description', inet_ntoa(device) as 'Device', inet_ntoa(ipnetstart) as 'IP Range Start', inet_ntoa(ipnetend) as 'IP Range end' from ipnets where ipnetid = " & IPNetID

                Dim conn As New MySqlConnection(mConnectionsString)

                Try
                    conn.Open()
                    Dim MyCommand As New MySqlCommand(sqlstring, conn)
                    Dim MyDataAdapter As New MySqlDataAdapter()
                    MyDataAdapter.SelectCommand = MyCommand

                    MyDataAdapter.Fill(ds)

                    Dim retdata As New PelbeVel.ReportInternIPData
                    If Not IsNothing(ds.Tables(0).Rows.Count) Then

                        For Each row As DataRow In ds.Tables(0).Rows

                            retdata.IPnetID = CType(row(0), Integer)
                            retdata.Device = row(2)
                            retdata.Desctription = row(1)
                            retdata.IPnetStart = row(3)
                            retdata.IPnetEnd = row(4)

                        Next

                    End If

                    ' Closed explicitly because the connection is not in a Using block; the Catch
                    ' below closes it on failure.
                    conn.Close()

                    Return retdata

                Catch ex As Exception
                    ' MySQL errors are logged only when DebugDBClass is set, unlike the SQL Server
                    ' branch, which always raises LogDBError.
                    If DebugDBClass Then RaiseEvent LogDBError("getIPNetRangeFromDevice", ex.Message)
                    If Not IsNothing(conn) Then conn.Close()
                    Return Nothing
                End Try

            End If

            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


End Class
