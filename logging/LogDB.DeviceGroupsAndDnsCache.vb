Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports PelbeVel
Imports System.Collections.Generic

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

#Region "Delegates"


#End Region
#Region "Fields"
#End Region

#Region "Properties"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads and updates device-group rows and IP-address cache rows in either SQL Server or MySQL,
    ''' and provides helpers for IPv4 number conversion, SQL string escaping, file counting and
    ''' date-to-seconds conversion. Each database method chooses its client classes from the
    ''' configured database type and builds its own connection from the shared connection string.
    ''' Connection, command and adapter objects sit in nested Using blocks, so they are disposed on
    ''' every exit path. Failures are reported through the LogDBError event and a sentinel return
    ''' value (Nothing, False or an empty string) instead of an exception. MySQL branches raise that
    ''' event only when DebugDBClass is set, while most SQL Server branches raise it
    ''' unconditionally. UpdateDeviceGroup branches on SelectedDatabaseType, but every other
    ''' database method reads mDBDatabaseType.
    ''' </summary>
    Public Function GetAllDeviceGroupsList() As List(Of PelbeVel.DeviceGroupData)
        ' Both branches fill this DataSet, and the rows are read from its first table.
        Dim myDS As New DataSet
        Dim returnVal As New List(Of PelbeVel.DeviceGroupData)
        Dim sqlString As String
        Dim myDeviceGroupData As PelbeVel.DeviceGroupData
        Try
            ' Only MSSQL and MYSQL are handled. Any other type skips both branches and reaches the
            ' Return Nothing after the If, so the caller gets Nothing rather than an empty list.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                sqlString = "Select id, description, devicetype, bindtodevicetype from devicegroups"
                Try

                    ' Because of the Using nesting, the connection is closed even when Open or
                    ' Fill throws and the Catch below returns Nothing.
                    Using MyConnection = New SqlConnection(mConnectionsString)
                        MyConnection.Open()
                        Using mysqlcomm = New SqlCommand(sqlString, MyConnection)
                            Using mysqldata = New SqlDataAdapter
                                mysqldata.SelectCommand = mysqlcomm
                                ' Fill creates Tables(0) with the columns in SELECT order, and the
                                ' loop below reads them by that position.
                                mysqldata.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    For Each myRow As DataRow In myDS.Tables(0).Rows
                                        myDeviceGroupData = New PelbeVel.DeviceGroupData
                                        ' Mapping is positional: 0 id, 1 description, 2
                                        ' devicetype, 3 bindtodevicetype. If the SELECT list is
                                        ' reordered, these indexes must change with it.
                                        myDeviceGroupData.DeviceGroupID = myRow(0)
                                        myDeviceGroupData.DeviceGroupDescription = myRow(1)
                                        myDeviceGroupData.DeviceType = myRow(2)
                                        myDeviceGroupData.BindToDeviceType = myRow(3)
                                        returnVal.Add(myDeviceGroupData)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    ' The return value is taken before the Finally runs, so clearing returnVal
                    ' there does not change what the caller receives.
                    Return returnVal
                Catch ex As Exception
                    ' The SQL Server branch always raises the full exception text. Nothing, not an
                    ' empty list, tells the caller that the read failed.
                    RaiseEvent LogDBError("GetAllDeviceGroupsList : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    returnVal = Nothing
                    myDS = Nothing
                End Try

            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' This query text matches the SQL Server branch and must stay in step with the
                ' positional reads below.
                sqlString = "Select id, description, devicetype, bindtodevicetype from devicegroups"
                Try
                    Using myConnection = New MySqlConnection(mConnectionsString)
                        myConnection.Open()
                        Using mysqlcomm = New MySqlCommand(sqlString, myConnection)
                            Using mysqldata = New MySqlDataAdapter
                                mysqldata.SelectCommand = mysqlcomm
                                mysqldata.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    For Each myRow As DataRow In myDS.Tables(0).Rows
                                        myDeviceGroupData = New PelbeVel.DeviceGroupData
                                        myDeviceGroupData.DeviceGroupID = myRow(0)
                                        myDeviceGroupData.DeviceGroupDescription = myRow(1)
                                        myDeviceGroupData.DeviceType = myRow(2)
                                        myDeviceGroupData.BindToDeviceType = myRow(3)
                                        returnVal.Add(myDeviceGroupData)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return returnVal
                Catch ex As Exception
                    ' MySQL errors are reported only in debug mode, and only the exception message
                    ' is sent.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("GetAllDeviceGroupsList", ex.Message)
                    End If
                    Return Nothing
                Finally
                    returnVal = Nothing
                    myDS = Nothing
                End Try
            End If
            ' Reached only when the database type matched neither branch.
            Return Nothing
        Catch ex As Exception
            ' Outer failures are swallowed silently and return Nothing.
            Return Nothing
        End Try
    End Function

    Public Function GetDeviceGroup(DeviceGroupId As Integer) As PelbeVel.DeviceGroupData Implements mdInterface.LogDbClass.GetDeviceGroup
        ' returns a certain devicegroupdata

        Dim myDS As New DataSet
        ' The result starts as an empty DeviceGroupData. When no row has the requested id, it is
        ' returned unfilled rather than as Nothing. Nothing therefore means an error or an
        ' unsupported database type.
        Dim myReturnValue As New PelbeVel.DeviceGroupData
        Dim sqlString As String

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The Integer id is appended as digits, for example 7 gives "where id = 7".
                sqlString = "Select id, description, devicetype, bindtodevicetype from devicegroups where id = " & DeviceGroupId
                Try

                    Using MyConnection = New SqlConnection(mConnectionsString)
                        MyConnection.Open()
                        Using mysqlcomm = New SqlCommand(sqlString, MyConnection)
                            Using mysqldata = New SqlDataAdapter
                                mysqldata.SelectCommand = mysqlcomm
                                mysqldata.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    ' If several rows matched, each overwrites the previous one
                                    ' and the last row's values are returned.
                                    For Each myRow As DataRow In myDS.Tables(0).Rows
                                        myReturnValue.DeviceGroupID = myRow(0)
                                        myReturnValue.DeviceGroupDescription = myRow(1)
                                        myReturnValue.DeviceType = myRow(2)
                                        myReturnValue.BindToDeviceType = myRow(3)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    ' As in the list method, the Finally runs after the return value is taken, so
                    ' setting the local to Nothing does not affect the result.
                    Return myReturnValue
                Catch ex As Exception
                    RaiseEvent LogDBError("GetDeviceGroup : reading data failed ", ex.ToString)
                    ' SQL Server read errors are always raised with full detail and return
                    ' Nothing.
                    Return Nothing
                Finally
                    myReturnValue = Nothing
                    myDS = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                sqlString = "Select id, description, devicetype, bindtodevicetype from devicegroups where id = " & DeviceGroupId
                Try
                    Using myConnection = New MySqlConnection(mConnectionsString)
                        myConnection.Open()
                        Using mysqlcomm = New MySqlCommand(sqlString, myConnection)
                            Using mysqldata = New MySqlDataAdapter
                                mysqldata.SelectCommand = mysqlcomm
                                mysqldata.Fill(myDS)
                                If Not IsNothing(myDS.Tables(0).Rows.Count) Then
                                    For Each myRow As DataRow In myDS.Tables(0).Rows
                                        myReturnValue.DeviceGroupID = myRow(0)
                                        myReturnValue.DeviceGroupDescription = myRow(1)
                                        myReturnValue.DeviceType = myRow(2)
                                        myReturnValue.BindToDeviceType = myRow(3)
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return myReturnValue
                Catch ex As Exception
                    ' The MySQL branch reports the failure only when DebugDBClass is set.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("GetDeviceGroup", ex.Message)
                    End If
                    Return Nothing
                Finally
                    myReturnValue = Nothing
                    myDS = Nothing
                End Try
            End If
            ' Reached when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function UpdateDeviceGroup(GroupID As Integer, GroupDescription As String) As Boolean Implements mdInterface.LogDbClass.UpdateDeviceGroup
        Dim sqlString As String

        ' If the type matches neither branch, or the outer Catch runs, the function reaches End
        ' Function with no Return and yields the Boolean default False.
        Try
            ' This method reads SelectedDatabaseType, whereas the getters above read
            ' mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' The id is written as a quoted literal, for example 12 gives "where id = '12'".
                ' The description travels as a parameter, so quotes inside it need no escaping.
                sqlString = "update devicegroups set description = @description where id = '" & GroupID & "'"
                Try

                    Using MyConnection = New SqlConnection(mConnectionsString)
                        MyConnection.Open()
                        Using mysqlcomm = New SqlCommand(sqlString, MyConnection)
                            ' A Nothing description is stored as an empty string rather than NULL.
                            mysqlcomm.Parameters.AddWithValue("@description", If(GroupDescription, ""))
                            ' The affected-row count is ignored, so True comes back even when no
                            ' group has that id.
                            mysqlcomm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateDeviceGroup : reading data failed ", ex.Message)
                    Return False
                End Try
            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                sqlString = "update devicegroups set description = @description where id = '" & GroupID & "'"
                Try
                    Using MyConnection = New MySqlConnection(mConnectionsString)
                        MyConnection.Open()
                        Using mysqlcomm = New MySqlCommand(sqlString, MyConnection)
                            mysqlcomm.Parameters.AddWithValue("@description", If(GroupDescription, ""))
                            mysqlcomm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' MySQL update failures are raised only in debug mode, and False is returned
                    ' either way.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("UpdateDeviceGroup", ex.Message)
                    End If
                    Return False
                End Try
            End If
        Catch ex As Exception

        End Try
    End Function

    Public Function INET_NTOA(ByVal Longip As Long) As String
        Dim tmpString As String
        Dim tmpvar As Long
        Try
            tmpString = ""
            For x As Integer = 1 To 4
                ' The / and ^ operators work in Double, and Int floors the quotient to the current
                ' byte value.
                tmpvar = Int(Longip / (256 ^ (4 - x)))
                ' The remainder carries the lower bytes into the next pass.
                Longip = Longip - (tmpvar * (256 ^ (4 - x)))
                ' A first byte above 255 means the input exceeds 32 bits, for example 4294967296
                ' gives 256. Err.Raise throws, and the Catch turns that into "-1".
                If tmpvar > 255 Then
                    Err.Raise(vbObjectError + 1, , )
                End If
                If x = 1 Then
                    ' The first byte has no leading dot, and the Long converts implicitly to text.
                    tmpString = tmpvar
                Else
                    tmpString = tmpString & "." & tmpvar
                End If
            Next
            Return tmpString
        Catch ex As Exception
            ' Callers receive the text "-1" on failure rather than an exception.
            Return "-1"
        End Try
    End Function

    Private Function INET_ATON(ByVal ipaddress As String) As Long
        Dim Temparr() As String
        Try
            Temparr = Split(ipaddress, ".", , CompareMethod.Binary)
            ' UBound of 3 means exactly four parts. Any other count returns 0, while a non-numeric
            ' part throws and returns -1.
            If UBound(Temparr) = 3 Then
                ' Each text part converts implicitly to a number in the arithmetic, and the Double
                ' result is converted to Long on return.
                Return (Temparr(0) * 256 ^ 3) + (Temparr(1) * 256 ^ 2) + (Temparr(2) * 256) + Temparr(3)
            End If
            Return 0
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Counts the files in the folder itself that match the pattern, without searching subfolders.
    ''' </summary>
    Function getFileCount(FileFolder As String, FilePattern As String) As Integer
        Try
            If IO.Directory.Exists(FileFolder) Then
                Dim myFiles() As String = IO.Directory.GetFiles(FileFolder, FilePattern)
                Dim fc As Integer = myFiles.Length()
                ' The matched paths are stored in GlobalReturnFiles even when the array is empty.
                ' If the folder is missing or an error occurs, that field is left unchanged.
                GlobalReturnFiles = myFiles
                If fc > 0 Then
                    Return fc
                End If
            End If
        Catch ex As Exception

        End Try

        ' A missing folder, no matches and an error all give 0.
        Return 0
    End Function

    ''' <summary>
    ''' Escapes text for use inside single-quoted SQL literals, using rules that depend on the
    ''' database type. Nothing or empty input gives "".
    ''' </summary>
    Public Function CheckSQLStr(inString As String) As String
        Dim outString As String = ""
        Try
            If IsNothing(inString) Then
                Return outString
            End If
            If inString.Length <= 0 Then
                Return outString
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Single quotes are doubled, so "it's" becomes "it''s". Double quotes become the
                ' text &#34;, so that entity is what gets stored.
                outString = Replace(inString, "'", "''")
                outString = Replace(outString, """", "&#34;")
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' For MySQL, backslashes are doubled first, before the quote replacements that
                ' follow.
                outString = Replace(inString, "\", "\\")
                outString = Replace(outString, "'", "''")
                outString = Replace(outString, """", "&#34;")
                ' The MySQL branch alone removes carriage returns and line feeds entirely, which
                ' joins multi-line text.
                outString = outString.Replace(vbCr, "")
                outString = outString.Replace(vbLf, "")
            End If
            ' For an unsupported database type, outString is still "" here.
            Return outString
        Catch ex As Exception
            ' Returns Nothing on failure, unlike the "" used for empty input.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a date from the separate text parts and returns seconds since 1970-01-01. For MySQL,
    ''' local time is first converted to UTC, while SQL Server uses the time as given. For example,
    ''' 2 January 1970 at "00:01:00" on SQL Server gives 86400 + 60 = 86460.
    ''' </summary>
    Public Function DateToUtc(inMonth As String, inDay As String, inTime As String, inYear As String) As Long
        Dim MyDateString As String
        Dim myTimeString As String

        ' An invalid part throws here to the caller, because On Error Resume Next only takes
        ' effect further down.
        Dim tempthen As Date = New Date(inYear, inMonth, inDay, Hour(inTime), Minute(inTime), Second(inTime))
        If mDBDatabaseType = DatabaseType.MYSQL Then
            tempthen = tempthen.ToUniversalTime
        End If

        Dim mydate As New Date(1970, 1, 1)

        ' The result is the day part in whole seconds from the epoch plus the time of day in
        ' seconds, added at the end.
        Dim mydate2 As New Date(tempthen.Year, tempthen.Month, tempthen.Day)
        On Error Resume Next
        MyDateString = DateDiff("s", mydate, mydate2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        myTimeString = DateDiff("s", "00:00:00", tempthen.ToLongTimeString, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Return CLng(MyDateString) + CLng(myTimeString)
    End Function

    ''' <summary>
    ''' Returns True when ipaddresslocal already has a row for the address. A Nothing input logs an
    ''' error and also returns True.
    ''' </summary>
    Public Function checkIPFromDNSCache(indata As PelbeVel.DbQueueData) As Boolean
        Dim sqlString As String = Nothing
        Try
            If IsNothing(indata) Then
                RaiseEvent LogDBError("checkIPFromDNSCache : indata is Null ", "")
                Return True
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The address is appended without quotes, so it is compared as a number, such as
                ' the value INET_ATON produces.
                sqlString = "select ipaddress from ipaddresslocal where ipaddress = " & indata.DNSCacheIPAddress
                Dim myDS As New DataSet
                Try
                    Using myConnection = New SqlConnection(mConnectionsString)
                        myConnection.Open()
                        Using mysqldata = New SqlDataAdapter
                            mysqldata.SelectCommand = New SqlCommand(sqlString, myConnection)
                            mysqldata.Fill(myDS)
                            If Not IsNothing(myDS) Then
                                If myDS.Tables.Count > 0 Then
                                    ' Any matching row counts as found, and zero rows gives False.
                                    If myDS.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If
                            End If
                        End Using
                    End Using
                    Return False
                Catch ex As Exception
                    ' Read errors return False, the same value as "not found".
                    RaiseEvent LogDBError("checkIPFromDNSCache - MSSQL ", ex.ToString)
                    Return False
                Finally
                    myDS = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                sqlString = "select ipaddress from ipaddresslocal where ipaddress = " & indata.DNSCacheIPAddress
                Dim myDS As New DataSet
                Try
                    Using myConnection = New MySqlConnection(mConnectionsString)
                        myConnection.Open()
                        Using mysqldata = New MySqlDataAdapter
                            mysqldata.SelectCommand = New MySqlCommand(sqlString, myConnection)
                            mysqldata.Fill(myDS)
                            If Not IsNothing(myDS) Then
                                If myDS.Tables.Count > 0 Then
                                    If myDS.Tables(0).Rows.Count > 0 Then
                                        Return True
                                    Else
                                        Return False
                                    End If
                                Else
                                    Return False
                                End If
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    ' For MySQL, the exception is raised here regardless of DebugDBClass.
                    RaiseEvent LogDBError("checkIPFromDNSCache - MYSQL ", ex.ToString)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' The outer handler adds the SQL text to the report, but only in debug mode.
            If DebugDBClass Then
                RaiseEvent LogDBError("checkIPFromDNSCache ", ex.ToString & " sqlString " & sqlString)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the DNS name, MAC address and init time of the cache row with a matching numeric
    ''' address. A Nothing input returns True without touching the database.
    ''' </summary>
    Public Function UpdateIPFromDNSCache(indata As PelbeVel.DbQueueData) As Boolean
        Dim sqlString As String = Nothing
        If IsNothing(indata) Then
            RaiseEvent LogDBError("UpdateIPFromDNSCache : indata is Null ", "")
            Return True
        End If
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' inittime and the address are concatenated directly, while the two text values
                ' are passed as parameters.
                sqlString = "update ipaddresslocal set dnsname = @dnsname, macaddress = @macaddress, inittime = " & indata.DNSCacheInitTime & " where ipaddress = " & indata.DNSCacheIPAddress
                Try
                    Using myConnection = New SqlConnection(mConnectionsString)
                        myConnection.Open()
                        Using mysqldata = New SqlDataAdapter
                            ' The adapter's InsertCommand only holds the UPDATE statement, which
                            ' is then executed directly.
                            mysqldata.InsertCommand = New SqlCommand(sqlString, myConnection)
                            ' The DNS name is stored with a leading space, for example "host"
                            ' becomes " host". The string-building variant below writes the same
                            ' form.
                            mysqldata.InsertCommand.Parameters.AddWithValue("@dnsname", " " & indata.DNSNames)
                            ' A Nothing MAC address is stored as an empty string.
                            mysqldata.InsertCommand.Parameters.AddWithValue("@macaddress", If(indata.DNSCacheMacAddress, ""))
                            ' The affected-row count is ignored, so True is returned even when no
                            ' row has that address.
                            mysqldata.InsertCommand().ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateIPFromDNSCache - writing data MSSQL", ex.ToString)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                sqlString = "update ipaddresslocal set dnsname = @dnsname, macaddress = @macaddress, inittime = " & indata.DNSCacheInitTime & " where ipaddress = " & indata.DNSCacheIPAddress
                Try
                    Using myConnection = New MySqlConnection(mConnectionsString)
                        myConnection.Open()
                        Using mysqldata = New MySqlDataAdapter
                            mysqldata.InsertCommand = New MySqlCommand(sqlString, myConnection)
                            mysqldata.InsertCommand.Parameters.AddWithValue("@dnsname", " " & indata.DNSNames)
                            mysqldata.InsertCommand.Parameters.AddWithValue("@macaddress", If(indata.DNSCacheMacAddress, ""))
                            mysqldata.InsertCommand().ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Unlike the SQL Server branch, this report carries only the exception
                    ' message.
                    RaiseEvent LogDBError("UpdateIPFromDNSCache - writing data Mysql ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            If DebugDBClass Then
                RaiseEvent LogDBError("UpdateIPFromDNSCache ", ex.ToString & " sqlString " & sqlString)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the same UPDATE statement as text instead of running it. The text values are escaped
    ''' with CheckSQLStr and placed inside single quotes.
    ''' </summary>
    Public Function UpdateIPFromDNSCacheStr(indata As PelbeVel.DbQueueData) As String
        Dim sqlString As String = Nothing

        If IsNothing(indata) Then
            RaiseEvent LogDBError("UpdateIPFromDNSCache : indata is Null ", "")
            ' A Nothing input gives an empty string, which the caller receives in place of a
            ' statement.
            Return ""
        End If
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The leading space inside the dnsname quote matches the parameterised update.
                ' inittime and ipaddress are inserted unquoted, as numbers.
                sqlString = "update ipaddresslocal set dnsname = ' " & CheckSQLStr(indata.DNSNames) & "', macaddress = '" & CheckSQLStr(indata.DNSCacheMacAddress) & "', inittime = " & indata.DNSCacheInitTime & " where ipaddress = " & indata.DNSCacheIPAddress
                Try
                    Return sqlString
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateIPFromDNSCacheStr - writing data MSSQL", ex.ToString)
                End Try
                Return ""
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' The MySQL text is identical apart from CheckSQLStr, which applies the MySQL
                ' escaping rules here.
                sqlString = "update ipaddresslocal set dnsname = ' " & CheckSQLStr(indata.DNSNames) & "', macaddress = '" & CheckSQLStr(indata.DNSCacheMacAddress) & "', inittime = " & indata.DNSCacheInitTime & " where ipaddress = " & indata.DNSCacheIPAddress
                Try
                    Return sqlString
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateIPFromDNSCacheStr - writing data Mysql ", ex.ToString)
                End Try
                Return ""
            End If
            ' An unsupported database type also yields an empty string.
            Return ""
        Catch ex As Exception
            If DebugDBClass Then
                RaiseEvent LogDBError("UpdateIPFromDNSCacheStr ", ex.ToString & " sqlString " & sqlString)
            End If
            Return ""
        End Try
    End Function


#End Region

End Class
