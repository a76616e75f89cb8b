' Reads and writes device and credential rows in either SQL Server or MySQL, choosing the provider
' from the database-type field on each call. Each method opens its own connection from
' mConnectionsString, runs one statement, and lets Using blocks close it. Failures are turned into
' a False or Nothing result, and most are also raised through the LogDBError event; some are
' reported only when DebugDBClass is True. CreateDevice writes the address after passing it
' through INET_ATON, and checkIfDeviceExist compares the ipaddress column against a converted
' address in the same way.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Text
Imports PelbeVel


Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Rewrites every stored field of the credential row whose CredentialID matches Credential.ID,
    ''' picking the provider from SelectedDatabaseType, where the other methods here use
    ''' mDBDatabaseType. True means the statement ran without an exception: the affected-row count
    ''' is never read, so an ID that matches no row still yields True. If neither provider matches,
    ''' or the outer Catch is hit, no Return runs and VB gives the Boolean default, False.
    ''' </summary>
    Public Function UpdateDeviceCredential(Credential As DeviceCredential) As Boolean
        Dim SQLString As New StringBuilder

        Try
            ' CredentialType, ProtocolVersion, Port and Timeout go into the SQL text as their own
            ' values, while the string fields go through named parameters. For example, Port 22
            ' and Timeout 5 produce "Port = 22, Timeout = 5" in the statement.
            SQLString.Append("update Credentials set Name = @Name, Description = @Description, CredentialType = " & Credential.CredentialType & ", Username = @Username")
            SQLString.Append(", Password = @Password, EnablePassword = @EnablePassword, readCommunity = @readCommunity, writeCommunity = @writeCommunity")
            SQLString.Append(", ProtocolVersion = " & Credential.ProtocolVersion & ", Domain = @Domain, Port = " & Credential.Port & ", Timeout = " & Credential.Timeout)
            SQLString.Append(", AuthProtocol = @AuthProtocol, AuthPassword = @AuthPassword, PrivProtocol = @PrivProtocol, PrivPassword = @PrivPassword, ContextName = @ContextName where CredentialID = @CredentialID")

            ' Each Nothing property becomes String.Empty, so every parameter is bound to a
            ' non-null value and those columns store empty text rather than NULL. The same
            ' dictionary feeds both provider branches below, and both bind these @-prefixed names.
            Dim SQLParameters As New Dictionary(Of String, Object) From {
                {"@Name", If(Credential.Name, String.Empty)},
                {"@Description", If(Credential.Description, String.Empty)},
                {"@Username", If(Credential.Username, String.Empty)},
                {"@Password", If(Credential.Password, String.Empty)},
                {"@EnablePassword", If(Credential.EnablePassword, String.Empty)},
                {"@readCommunity", If(Credential.CommunityRead, String.Empty)},
                {"@writeCommunity", If(Credential.CommunityWrite, String.Empty)},
                {"@AuthPassword", If(Credential.AuthPassword, String.Empty)},
                {"@PrivPassword", If(Credential.PrivPassword, String.Empty)},
                {"@Domain", If(Credential.Domain, String.Empty)},
                {"@AuthProtocol", If(Credential.AuthProtocol, String.Empty)},
                {"@PrivProtocol", If(Credential.PrivProtocol, String.Empty)},
                {"@ContextName", If(Credential.ContextName, String.Empty)},
                {"@CredentialID", If(Credential.ID, String.Empty)}
            }

            If SelectedDatabaseType = DatabaseType.MSSQL Then
                Try
                    ' The connection is opened fresh for this one statement, and the Using blocks
                    ' dispose the command and connection even when ExecuteNonQuery throws, before
                    ' the Catch runs.
                    Using sqlConnection1 As New SqlConnection(mConnectionsString)

                        sqlConnection1.Open()

                        Using cmd As SqlCommand = New SqlCommand()
                            cmd.Connection = sqlConnection1
                            cmd.CommandText = SQLString.ToString
                            ' Parameters are bound by name, so the order of the dictionary entries
                            ' has no effect on which value lands in which column.
                            For Each SQLParameter In SQLParameters
                                cmd.Parameters.AddWithValue(SQLParameter.Key, SQLParameter.Value)
                            Next
                            cmd.ExecuteNonQuery()
                        End Using

                    End Using
                    Return True
                Catch ex As Exception
                    ' On MSSQL the error is always raised, whereas the MySQL branch below raises
                    ' it only when DebugDBClass is True; both return False.
                    RaiseEvent LogDBError("UpdateDeviceCredential : reading data failed ", ex.Message)
                    Return False
                End Try
            End If

            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()

                        Using cmd As New MySqlCommand()
                            cmd.Connection = sqlConnection
                            cmd.CommandText = SQLString.ToString
                            For Each SQLParameter In SQLParameters
                                cmd.Parameters.AddWithValue(SQLParameter.Key, SQLParameter.Value)
                            Next
                            cmd.ExecuteNonQuery()
                        End Using

                    End Using
                    Return True
                Catch ex As Exception
                    If DebugDBClass = True Then RaiseEvent LogDBError("UpdateDeviceCredential", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Loads the whole devicetypes table into a new mDeviceTypesCollection, one mDeviceTypes per
    ''' row. An empty table gives an empty collection, while a failed read or an unrecognised
    ''' mDBDatabaseType gives Nothing.
    ''' </summary>
    Public Function GetAllDeviceTypes() As mDeviceTypesCollection
        Dim dataSet As New DataSet
        Dim aDeviceTypesCollection As New mDeviceTypesCollection

        Try


            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim sqlString As String = "Select id, devicetypename, devicetype from devicetypes"

                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)

                        sqlConnection.Open()

                        Using sqlCommand As New SqlCommand(sqlString, sqlConnection)
                            Using SqlDataAdapter As New SqlDataAdapter()
                                SqlDataAdapter.SelectCommand = sqlCommand
                                SqlDataAdapter.Fill(dataSet)

                                If Not IsNothing(dataSet.Tables(0).Rows.Count) Then
                                    For Each dRow As DataRow In dataSet.Tables(0).Rows
                                        Dim aDeviceType As New mDeviceTypes
                                        ' Columns are read by position, so the SELECT list order
                                        ' decides the mapping: id goes to DeviceTypeID,
                                        ' devicetypename to Description, and devicetype to
                                        ' DeviceType. Reordering the query would swap these
                                        ' fields.
                                        aDeviceType.DeviceTypeID = dRow(0)
                                        aDeviceType.Description = dRow(1)
                                        aDeviceType.DeviceType = dRow(2)
                                        aDeviceTypesCollection.Add(aDeviceType)
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using

                        End Using

                    End Using

                    Return aDeviceTypesCollection
                Catch ex As Exception
                    ' On MSSQL a failed read returns Nothing. The MySQL branch does the same
                    ' and always reports the failure.
                    RaiseEvent LogDBError("GetAllDeviceTypes : reading data failed ", ex.ToString)
                    Return Nothing
                Finally

                    ' The Return value is already taken before Finally runs, so setting these
                    ' locals to Nothing only drops this method's references; the caller still
                    ' receives the filled collection.
                    aDeviceTypesCollection = Nothing
                    dataSet = Nothing

                End Try

            End If

            ' This branch repeats the same query and column mapping as the MSSQL one, with only
            ' the provider classes changed.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String = "Select id, devicetypename, devicetype from devicetypes"

                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)

                        sqlConnection.Open()

                        Using sqlCommand As New MySqlCommand(sqlString, sqlConnection)
                            Using SqlDataAdapter As New MySqlDataAdapter()
                                SqlDataAdapter.SelectCommand = sqlCommand
                                SqlDataAdapter.Fill(dataSet)

                                If Not IsNothing(dataSet.Tables(0).Rows.Count) Then
                                    For Each dRow As DataRow In dataSet.Tables(0).Rows
                                        Dim aDeviceType As New mDeviceTypes
                                        aDeviceType.DeviceTypeID = dRow(0)
                                        aDeviceType.Description = dRow(1)
                                        aDeviceType.DeviceType = dRow(2)
                                        aDeviceTypesCollection.Add(aDeviceType)
                                    Next
                                End If

                            End Using

                        End Using

                    End Using

                    Return aDeviceTypesCollection
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllDeviceTypes : reading data failed ", ex.ToString)
                    Return Nothing
                Finally

                    aDeviceTypesCollection = Nothing
                    dataSet = Nothing

                End Try

            End If

            ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL, because every path
            ' inside each branch returns.
            Return Nothing
        Catch ex As Exception
            ' An exception outside the inner Try blocks ends here silently, without raising
            ' LogDBError.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the distinct devicevendor values of the devices table, ascending in the database's
    ''' ordering, with NULL and empty values left out. Example: stored vendors NULL, "", "B", "A",
    ''' "B" give the list {"A", "B"}. DISTINCT collapses the repeated "B", and the checks in the
    ''' loop drop the NULL and the empty string.
    ''' </summary>
    Public Function GetAllDeviceVendors() As List(Of String)
        Dim dataSet As New DataSet
        Dim VendorsList As New List(Of String)

        Try


            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim sqlString As String = "Select distinct devicevendor from devices order by devicevendor asc"

                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)

                        sqlConnection.Open()

                        Using sqlCommand As New SqlCommand(sqlString, sqlConnection)
                            Using SqlDataAdapter As New SqlDataAdapter()
                                SqlDataAdapter.SelectCommand = sqlCommand
                                SqlDataAdapter.Fill(dataSet)

                                If Not IsNothing(dataSet.Tables(0).Rows.Count) Then
                                    For Each dRow As DataRow In dataSet.Tables(0).Rows

                                        ' Rows holding NULL and rows holding an empty string are
                                        ' both skipped, so neither ever appears in the returned
                                        ' list.
                                        If Not IsDBNull(dRow(0)) Then
                                            If Not String.IsNullOrEmpty(dRow(0).ToString) Then
                                                VendorsList.Add(dRow(0).ToString)
                                            End If
                                        End If

                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using

                        End Using

                    End Using

                    Return VendorsList
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllDeviceVendors : reading data failed ", ex.ToString)
                    ' On either provider a failed read returns Nothing.
                    Return Nothing
                Finally

                    ' As in GetAllDeviceTypes, the returned list is captured before Finally runs,
                    ' so clearing VendorsList here does not affect what the caller gets.
                    VendorsList = Nothing
                    dataSet = Nothing

                End Try

            End If

            ' The MySQL branch uses the same query and filtering; a failed read reports the full
            ' exception text and returns Nothing.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String = "Select distinct devicevendor from devices order by devicevendor asc"

                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)

                        sqlConnection.Open()

                        Using sqlCommand As New MySqlCommand(sqlString, sqlConnection)
                            Using SqlDataAdapter As New MySqlDataAdapter()
                                SqlDataAdapter.SelectCommand = sqlCommand
                                SqlDataAdapter.Fill(dataSet)

                                If Not IsNothing(dataSet.Tables(0).Rows.Count) Then
                                    For Each dRow As DataRow In dataSet.Tables(0).Rows
                                        If Not IsDBNull(dRow(0)) Then
                                            If Not String.IsNullOrEmpty(dRow(0).ToString) Then
                                                VendorsList.Add(dRow(0).ToString)
                                            End If
                                        End If
                                    Next
                                Else
                                    Return VendorsList
                                End If

                            End Using

                        End Using

                    End Using

                    Return VendorsList
                Catch ex As Exception
                    RaiseEvent LogDBError("GetAllDeviceVendors : reading data failed ", ex.ToString)
                    Return Nothing
                Finally

                    VendorsList = Nothing
                    dataSet = Nothing

                End Try

            End If

            ' Reached only for a database type other than MSSQL or MYSQL.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns True only when at least one devices row matches the given address, so False covers
    ''' both "not found" and any failure. Inner failures are raised through LogDBError with the SQL
    ''' text appended to the exception. The MSSQL branch converts the address with the INET_ATON
    ''' helper, as CreateDevice does, while the MySQL branch converts it with the server's inet_aton
    ''' function. If neither provider matches, the function falls through to the Boolean default,
    ''' False.
    ''' </summary>
    Public Function checkIfDeviceExist(ipaddress As String) As Boolean

        Try
            Dim sqlString As String = ""

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' INET_ATON runs before the inner Try, so an exception from it skips the inner
                ' Catch and lands in the outer one, which reports only when DebugDBClass is True.
                sqlString = "select ipaddress from devices where ipaddress = " & INET_ATON(ipaddress)
                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        Dim DS As New DataSet
                        sqlConnection.Open()

                        Using SqlDataAdapter As New SqlDataAdapter()
                            SqlDataAdapter.SelectCommand = New SqlCommand(sqlString, sqlConnection)
                            SqlDataAdapter.SelectCommand.ExecuteNonQuery()
                            SqlDataAdapter.Fill(DS)
                            If Not IsNothing(DS) Then
                                If DS.Tables.Count > 0 Then
                                    ' Only the row count matters here; the selected ipaddress
                                    ' values are never read.
                                    If DS.Tables(0).Rows.Count > 0 Then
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
                    RaiseEvent LogDBError("checkIfDeviceExist ", ex.ToString & " sqlString " & sqlString)
                    Return False
                End Try
            End If


            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Here the raw address text is bound as a parameter and converted on the server. A
                ' Nothing address is bound as an empty string, so the parameter is never null.
                sqlString = "select ipaddress from devices where ipaddress = inet_aton(@ipaddress)"
                Try
                    Dim DS As New DataSet
                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using SqlDataAdapter As New MySqlDataAdapter()
                            SqlDataAdapter.SelectCommand = New MySqlCommand(sqlString, sqlConnection)
                            SqlDataAdapter.SelectCommand.Parameters.AddWithValue("@ipaddress", If(ipaddress, String.Empty))
                            SqlDataAdapter.Fill(DS)
                            If Not IsNothing(DS) Then
                                If DS.Tables.Count > 0 Then
                                    If DS.Tables(0).Rows.Count > 0 Then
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
                    RaiseEvent LogDBError("checkIfDeviceExist ", ex.ToString & " sqlString " & sqlString)
                    Return False
                End Try
            End If
        Catch ex As Exception
            If DebugDBClass = True Then RaiseEvent LogDBError("checkIfDeviceExist ", ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one devices row with status fixed at 0, the State argument in the active column, and
    ''' hostname, deviceid and description bound as parameters, where Nothing becomes an empty
    ''' string. It makes no existence check of its own; a repeated address is refused only if the
    ''' table's constraints refuse it, in which case the error is raised and False returned. True
    ''' means the insert ran without an exception, and an unrecognised database type falls through
    ''' to the Boolean default, False.
    ''' </summary>
    Public Function CreateDevice(deviceid As String, ipaddress As String, hostname As String, devicetype As Integer, State As DeviceState, devicegroup As Integer, description As String) As Boolean
        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The INET_ATON result, devicetype, State and devicegroup are written straight
                ' into the SQL text, with the converted address quoted as a string literal.
                ' Because this line runs before the inner Try, an exception from INET_ATON is
                ' handled by the outer Catch, which reports only in debug mode.
                Dim sqlString As String = "INSERT INTO devices (ipaddress,hostname,deviceid,devicetype,active,devicegroup,description, status) VALUES ('" & INET_ATON(ipaddress) & "',@hostname,@deviceid," & devicetype & "," & State & " , " & devicegroup & " , @description, 0)"

                Try
                    Using sqlConnection1 As New SqlConnection(mConnectionsString)

                        sqlConnection1.Open()

                        Using cmd As SqlCommand = New SqlCommand()
                            cmd.Connection = sqlConnection1
                            cmd.CommandText = sqlString
                            cmd.Parameters.AddWithValue("@hostname", If(hostname, String.Empty))
                            cmd.Parameters.AddWithValue("@deviceid", If(deviceid, String.Empty))
                            cmd.Parameters.AddWithValue("@description", If(description, String.Empty))
                            cmd.ExecuteNonQuery()
                        End Using

                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateDevice : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' The MySQL statement matches the MSSQL one and also converts the address client-side
            ' with INET_ATON, whereas checkIfDeviceExist on MySQL converts with the server's
            ' inet_aton.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlString As String = "INSERT INTO devices (ipaddress,hostname,deviceid,devicetype,active,devicegroup,description,status) VALUES ('" & INET_ATON(ipaddress) & "',@hostname,@deviceid," & devicetype & "," & State & " , " & devicegroup & " , @description, 0)"

                Try

                    Using sqlConnection1 As New MySqlConnection(mConnectionsString)

                        sqlConnection1.Open()

                        Using cmd As MySqlCommand = New MySqlCommand()
                            cmd.Connection = sqlConnection1
                            cmd.CommandText = sqlString
                            cmd.Parameters.AddWithValue("@hostname", If(hostname, String.Empty))
                            cmd.Parameters.AddWithValue("@deviceid", If(deviceid, String.Empty))
                            cmd.Parameters.AddWithValue("@description", If(description, String.Empty))
                            cmd.ExecuteNonQuery()
                        End Using

                    End Using
                    Return True
                Catch ex As Exception
                    ' This branch raises the error unconditionally, unlike the MySQL branch of
                    ' UpdateDeviceCredential, which raises only when DebugDBClass is True.
                    RaiseEvent LogDBError("CreateDevice : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            If DebugDBClass = True Then RaiseEvent LogDBError("CreateDevice ", ex.Message)
            Return False
        End Try

    End Function
End Class
