' Stores and reads per-device software and network asset rows (feature roles, Windows services and
' IPv4 routes) for the LogDbClass interface. Each method checks its input, then branches on
' mDBDatabaseType to run the same parameterized statement through either the SQL Server or the
' MySQL provider. Every call opens its own connection in a Using block and disposes it before
' returning, so the only state shared between calls is the connection string, database type and
' debug flag read from class fields. Failures come back as False or Nothing and are reported
' through the LogDBError event.
Imports mdInterface
Imports System.Data.SqlClient
Imports PelbeVel
Imports fglogging
Imports System.Data.OleDb
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements LogDbClass

#Region "Asset_SW_FeatureRole"

    ''' <summary>
    ''' Update an FeatureRole in the LogDB
    ''' </summary>
    ''' <param name="Asset">FeatureRole with a valid value for Asset.RoleName, Asset.RoleID and Asset.DeviceID</param>
    ''' <returns>True if command was successful otherwise false</returns>
    Public Function Update_Asset_SW_FeatureRole(ByVal Asset As Asset_SW_FeatureRole) As Boolean Implements LogDbClass.Update_Asset_SW_FeatureRole
        ' Two Try levels: the inner ones in each provider branch always raise LogDBError with a
        ' "failed" message, while this outer one catches anything thrown outside them and reports
        ' it only when DebugDBClass is set.
        Try
            ' A missing asset returns False before any connection is opened, the same result a
            ' failed write gives.
            If IsNothing(Asset) Then
                Return False
            End If
            Dim cmd As String


            ' Only MSSQL and MYSQL are handled; with any other value both branches are skipped and
            ' the function reaches End Function without a Return, which yields the Boolean default
            ' False.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' RoleID together with DeviceID picks the row and RoleName is the only column
                ' written, so ParentRoleID is left as stored. WITH (ROWLOCK) is a SQL Server table
                ' hint asking for row-level locks; MySQL has no such syntax, so the MySQL branch
                ' drops it.
                cmd = "UPDATE Asset_SW_FeatureRole with (ROWLOCK) set RoleName = @RoleName" & " where RoleID = @RoleID and DeviceID = @DeviceID"
                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As SqlCommand = New SqlCommand
                            scmd.Connection = cn
                            scmd.CommandText = cmd
                            ' If(x, "") swaps a Nothing string for an empty one, so the column
                            ' receives '' rather than NULL; RoleID is a value passed as it is.
                            scmd.Parameters.AddWithValue("@RoleName", If(Asset.RoleName, ""))
                            scmd.Parameters.AddWithValue("@RoleID", Asset.RoleID)
                            scmd.Parameters.AddWithValue("@DeviceID", If(Asset.DeviceID, ""))
                            ' The affected-row count is not read, so True means only that the
                            ' statement ran, including when no row matched RoleID and DeviceID.
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Update_Asset_SW_FeatureRole : Writing Data failed ", ex.Message)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same statement without the SQL Server lock hint.
                cmd = "UPDATE Asset_SW_FeatureRole set RoleName = @RoleName" & " where RoleID = @RoleID and DeviceID = @DeviceID"
                Try
                    ' Both providers read the one mConnectionsString, so its format has to suit
                    ' whichever provider mDBDatabaseType selects.
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As MySqlCommand = New MySqlCommand
                            scmd.Connection = cn
                            scmd.CommandText = cmd
                            ' MySQL Connector accepts the same @-prefixed parameter names, which
                            ' is why the parameter lists of the two branches are identical.
                            scmd.Parameters.AddWithValue("@RoleName", If(Asset.RoleName, ""))
                            scmd.Parameters.AddWithValue("@RoleID", Asset.RoleID)
                            scmd.Parameters.AddWithValue("@DeviceID", If(Asset.DeviceID, ""))
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Update_Asset_SW_FeatureRole : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Only reached for exceptions outside the provider Try blocks; without DebugDBClass
            ' the failure is silent apart from the False result.
            If DebugDBClass Then
                RaiseEvent LogDBError("Update_Asset_SW_FeatureRole ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This function checks if a rolename for a deviceid exists in database
    ''' </summary>
    ''' <param name="DeviceID">ID of the device</param>
    ''' <param name="RoleName">Name of the role (e.g. Administrator)</param>
    ''' <param name="RoleID">Identifier of the role</param>
    ''' <returns>True or False</returns>
    Public Function CheckIfExist_Asset_SW_FeatureRole(ByVal DeviceID As String, ByVal RoleName As String, ByVal RoleID As Integer) As Boolean Implements LogDbClass.CheckIfExist_Asset_SW_FeatureRole
        Dim cmd As String
        ' The DataSet is filled by the adapter; the SQL Server branch clears the reference in its
        ' Finally after the result has already been decided.
        Dim dt As New DataSet


        Try
            ' Nothing or "" for DeviceID or RoleName returns False without querying, so to the
            ' caller an empty key looks the same as "not found".
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If
            If String.IsNullOrEmpty(RoleName) Then
                Return False
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Only DeviceID is selected because the row count alone decides the answer; the
                ' match is on DeviceID and RoleName.
                cmd = "Select DeviceID from Asset_SW_FeatureRole where DeviceID = @DeviceID and " & "RoleName = @RoleName"
                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        ' The constructor overload binds the command text and the already opened
                        ' connection in one step.
                        Using scmd As SqlCommand = New SqlCommand(cmd, cn)
                            scmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            scmd.Parameters.AddWithValue("@RoleName", RoleName)
                            Using da As New SqlDataAdapter()
                                da.SelectCommand = scmd
                                ' Fill finds the connection open and leaves it open; the enclosing
                                ' Using blocks close it when the Return below leaves them.
                                da.Fill(dt)
                                ' One or more rows count as existing, so duplicates stored for
                                ' the pair do not read as none.
                                If dt.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' ex.ToString carries the stack trace as well. The MySQL branch reports only
                    ' ex.Message.
                    RaiseEvent LogDBError("CheckIfExist_Asset_SW_FeatureRole : reading data failed ", ex.ToString())
                    Return False
                Finally
                    ' Finally runs after the Return inside the Try; clearing dt cannot change the
                    ' Boolean already chosen.
                    dt = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                cmd = "Select DeviceID from Asset_SW_FeatureRole where DeviceID = @DeviceID and " & "RoleName = @RoleName"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As MySqlCommand = New MySqlCommand(cmd, cn)
                            scmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            scmd.Parameters.AddWithValue("@RoleName", RoleName)
                            Using da As New MySqlDataAdapter()
                                da.SelectCommand = scmd
                                da.Fill(dt)
                                ' Same one-or-more-rows rule as the SQL Server branch.
                                If dt.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Unlike the SQL Server branch, this message has no "reading data failed" text
                    ' and carries only ex.Message.
                    RaiseEvent LogDBError("CheckIfExist_Asset_SW_FeatureRole", ex.Message)
                    Return False
                End Try
            End If

            ' Reached only when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return False
        Catch ex As Exception
            ' This outer handler returns False without raising LogDBError at all.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns all feature roles for a given deviceid
    ''' </summary>
    ''' <param name="DeviceID">ID of the device</param>
    ''' <returns>List of all feature roles (Administator, WDS, ..) for the target</returns>
    Public Function Get_Asset_SW_FeatureRolesAsList(ByVal DeviceID As String) As System.Collections.Generic.List(Of Asset_SW_FeatureRole) Implements LogDbClass.Get_Asset_SW_FeatureRolesAsList
        Dim cmd As String
        Dim dt As New DataSet
        ' The list is created before branching, so a successful query with no matches returns an
        ' empty list, whereas any failure returns Nothing; callers have to tell these two apart.
        Dim allAssets As New List(Of Asset_SW_FeatureRole)

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Rows are later read by ordinal, r(0) to r(3), so the column order in this SELECT
                ' must stay DeviceID, RoleName, RoleID, ParentRoleID.
                cmd = "Select DeviceID, RoleName, RoleID, ParentRoleID from Asset_SW_FeatureRole where DeviceID = @DeviceID"
                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As SqlCommand = New SqlCommand(cmd, cn)
                            ' A Nothing DeviceID becomes "", so the query still runs and matches
                            ' only rows whose DeviceID is empty, usually yielding an empty list.
                            scmd.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using da As New SqlDataAdapter()
                                da.SelectCommand = scmd
                                da.Fill(dt)
                                ' Fill adds a result table even when the SELECT returns zero rows,
                                ' so for an unknown device the loop simply does not run and the
                                ' empty list is returned.
                                If Not IsNothing(dt.Tables(0)) Then
                                    For Each r As DataRow In dt.Tables(0).Rows
                                        If Not IsNothing(r) Then
                                            Dim newAsset As New Asset_SW_FeatureRole
                                            ' DeviceID is converted with ToString, which turns
                                            ' DBNull into "", so it needs no separate DBNull
                                            ' check.
                                            newAsset.DeviceID = r(0).ToString
                                            If Not IsDBNull(r(1)) Then newAsset.RoleName = r(1).ToString Else newAsset.RoleName = ""
                                            ' DBNull maps to 0 for RoleID and ParentRoleID and to
                                            ' "" for RoleName; e.g. a row (dev1, NULL, 5, NULL)
                                            ' becomes RoleName "", RoleID 5, ParentRoleID 0.
                                            ' Non-null values are converted implicitly from Object
                                            ' to the property types.
                                            If Not IsDBNull(r(2)) Then newAsset.RoleID = r(2) Else newAsset.RoleID = 0
                                            If Not IsDBNull(r(3)) Then newAsset.ParentRoleID = r(3) Else newAsset.ParentRoleID = 0
                                            allAssets.Add(newAsset)
                                        End If
                                    Next

                                    ' Returning from inside the Using blocks disposes adapter,
                                    ' command and connection, then runs both Finally blocks that
                                    ' clear dt.
                                    Return allAssets
                                Else
                                    Return Nothing
                                End If

                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' ex.ToString includes the stack trace in the reported text.
                    RaiseEvent LogDBError("Get_Asset_SW_FeatureRolesAsList : reading data failed ", ex.ToString())
                    Return Nothing
                Finally
                    dt = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                cmd = "Select DeviceID, RoleName, RoleID, ParentRoleID from Asset_SW_FeatureRole where DeviceID = @DeviceID"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As MySqlCommand = New MySqlCommand(cmd, cn)
                            ' Same Nothing-to-"" substitution as the SQL Server branch, so both
                            ' providers give the same empty result for a Nothing DeviceID.
                            scmd.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using da As New MySqlDataAdapter()
                                da.SelectCommand = scmd
                                da.Fill(dt)
                                If Not IsNothing(dt.Tables(0)) Then
                                    For Each r As DataRow In dt.Tables(0).Rows
                                        If Not IsNothing(r) Then
                                            Dim newAsset As New Asset_SW_FeatureRole
                                            newAsset.DeviceID = r(0).ToString
                                            If Not IsDBNull(r(1)) Then newAsset.RoleName = r(1).ToString Else newAsset.RoleName = ""
                                            If Not IsDBNull(r(2)) Then newAsset.RoleID = r(2) Else newAsset.RoleID = 0
                                            If Not IsDBNull(r(3)) Then newAsset.ParentRoleID = r(3) Else newAsset.ParentRoleID = 0
                                            allAssets.Add(newAsset)
                                        End If
                                    Next

                                    Return allAssets
                                Else
                                    Return Nothing
                                End If

                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Here a read failure is reported only when DebugDBClass is set, whereas the
                    ' SQL Server branch always raises LogDBError.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("Get_Asset_SW_FeatureRolesAsList", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If

            ' Reached only for an unhandled database type; Nothing here cannot be told apart from
            ' a failed read.
            Return Nothing
        Catch ex As Exception
            ' Errors reaching this outer handler are swallowed without an event.
            Return Nothing
        Finally
            ' Runs on every exit path, after the inner Finally in the SQL Server branch has
            ' already cleared dt.
            dt = Nothing
        End Try
    End Function

    ''' <summary>
    ''' This function checks if a windows service for a deviceid exists in database
    ''' </summary>
    ''' <param name="DeviceID">ID of the device</param>
    ''' <param name="Name">Name of the service</param>
    ''' <returns>True or False</returns>
    Public Function CheckIfExist_Asset_SW_WindowsService(ByVal DeviceID As String, ByVal Name As String) As Boolean Implements LogDbClass.CheckIfExist_Asset_SW_WindowsService
        Dim cmd As String
        Dim dt As New DataSet


        Try
            ' Both key parts must be non-empty; either empty one gives False without a query, the
            ' same as "not found".
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If
            If String.IsNullOrEmpty(Name) Then
                Return False
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The table name is plural, Asset_SW_WindowsServices; DeviceID plus Name is the
                ' same key the Update_Asset_SW_WindowsServices WHERE clause uses.
                cmd = "Select DeviceID from Asset_SW_WindowsServices where DeviceID = @DeviceID and " & "Name = @Name"
                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As SqlCommand = New SqlCommand(cmd, cn)
                            scmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            scmd.Parameters.AddWithValue("@Name", Name)
                            Using da As New SqlDataAdapter()
                                da.SelectCommand = scmd
                                da.Fill(dt)
                                ' One or more rows count as existing. Two stored rows for the
                                ' same pair return True.
                                If dt.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("CheckIfExist_Asset_SW_WindowsService : reading data failed ", ex.ToString())
                    Return False
                Finally
                    ' Clears the DataSet reference after the answer has been chosen; the MySQL
                    ' branch has no such Finally.
                    dt = Nothing
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                cmd = "Select DeviceID from Asset_SW_WindowsServices where DeviceID = @DeviceID and " & "Name = @Name"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As MySqlCommand = New MySqlCommand(cmd, cn)
                            scmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            scmd.Parameters.AddWithValue("@Name", Name)
                            Using da As New MySqlDataAdapter()
                                da.SelectCommand = scmd
                                da.Fill(dt)
                                ' Same one-or-more-rows rule as the SQL Server branch.
                                If dt.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' Reports ex.Message only, with a shorter message than the SQL Server branch.
                    RaiseEvent LogDBError("CheckIfExist_Asset_SW_WindowsService", ex.Message)
                    Return False
                End Try
            End If

            ' Reached only when mDBDatabaseType matches neither provider.
            Return False
        Catch ex As Exception
            ' Swallows the error and reports "not found".
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Add an WindowsService to the LogDB
    ''' </summary>
    ''' <param name="Asset">WindowsService with a valid value for Asset.DeviceID is mandatory</param>
    ''' <returns>True if command was successful otherwise false</returns>
    Public Function Add_Asset_SW_WindowsServices(ByVal Asset As Asset_SW_WindowsServices) As Boolean Implements LogDbClass.Add_Asset_SW_WindowsServices
        Try
            If IsNothing(Asset) Then
                Return False
            End If

            ' DeviceID is the only required field; every other string field may be Nothing and is
            ' stored as "".
            If String.IsNullOrEmpty(Asset.DeviceID) Then
                Return False
            End If

            Dim cmd As String


            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' No existence check is made here; a second call with the same DeviceID and Name
                ' inserts another row unless the table's own constraints reject it, in which case
                ' the insert error is reported and False returned.
                cmd = "INSERT INTO Asset_SW_WindowsServices (DeviceID, IPAddress,Name, DisplayName,Description,StartMode,State,ProcessPath, Username) " & "VALUES (@DeviceID,@IPAddress,@Name,@DisplayName,@Description,@StartMode,@State,@ProcessPath,@Username)"

                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As SqlCommand = New SqlCommand
                            scmd.Connection = cn
                            scmd.CommandText = cmd
                            scmd.Parameters.AddWithValue("@DeviceID", If(Asset.DeviceID, ""))
                            scmd.Parameters.AddWithValue("@IPAddress", If(Asset.IPAddress, ""))
                            scmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            scmd.Parameters.AddWithValue("@DisplayName", If(Asset.DisplayName, ""))
                            scmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            scmd.Parameters.AddWithValue("@StartMode", If(Asset.StartMode, ""))
                            scmd.Parameters.AddWithValue("@State", If(Asset.State, ""))
                            ' The asset's Path property is stored in the ProcessPath column.
                            scmd.Parameters.AddWithValue("@ProcessPath", If(Asset.Path, ""))
                            scmd.Parameters.AddWithValue("@Username", If(Asset.Username, ""))
                            ' An ExecuteNonQuery that throws lands in the catch below; otherwise
                            ' the insert counts as successful.
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Add_Asset_SW_WindowsServices : Writing Data failed ", ex.Message)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' Identical column list and parameter names to the SQL Server branch.
                cmd = "INSERT INTO Asset_SW_WindowsServices (DeviceID, IPAddress,Name, DisplayName,Description,StartMode,State,ProcessPath, Username) " & "VALUES (@DeviceID,@IPAddress,@Name,@DisplayName,@Description,@StartMode,@State,@ProcessPath,@Username)"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As MySqlCommand = New MySqlCommand
                            scmd.Connection = cn
                            scmd.CommandText = cmd
                            scmd.Parameters.AddWithValue("@DeviceID", If(Asset.DeviceID, ""))
                            scmd.Parameters.AddWithValue("@IPAddress", If(Asset.IPAddress, ""))
                            scmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            scmd.Parameters.AddWithValue("@DisplayName", If(Asset.DisplayName, ""))
                            scmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            scmd.Parameters.AddWithValue("@StartMode", If(Asset.StartMode, ""))
                            scmd.Parameters.AddWithValue("@State", If(Asset.State, ""))
                            scmd.Parameters.AddWithValue("@ProcessPath", If(Asset.Path, ""))
                            scmd.Parameters.AddWithValue("@Username", If(Asset.Username, ""))
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Reports ex.Message only; the caller sees just False.
                    RaiseEvent LogDBError("Add_Asset_SW_WindowsServices : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Only exceptions outside the provider Try blocks reach here, and they are reported
            ' only with DebugDBClass set.
            If DebugDBClass Then
                RaiseEvent LogDBError("Add_Asset_SW_WindowsServices ", ex.Message)
            End If
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Update an WindowsService in the LogDB
    ''' </summary>
    ''' <param name="Asset">WindowsService with a valid value for Asset.Name and Asset.DeviceID</param>
    ''' <returns>True if command was successful otherwise false</returns>
    Public Function Update_Asset_SW_WindowsServices(ByVal Asset As Asset_SW_WindowsServices) As Boolean Implements LogDbClass.Update_Asset_SW_WindowsServices
        Try
            ' A missing asset returns False; unlike the Add method, an empty DeviceID or Name is
            ' not rejected, and it is sent as "" in the WHERE clause.
            If IsNothing(Asset) Then
                Return False
            End If
            Dim cmd As String


            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Name and DeviceID select the row and IPAddress is not in the SET list, so the
                ' address written by Add_Asset_SW_WindowsServices is never changed by an update.
                ' The ROWLOCK hint is SQL Server only.
                cmd = "UPDATE Asset_SW_WindowsServices with (ROWLOCK) set DisplayName = @DisplayName, Description = @Description, StartMode = @StartMode, State = @State, ProcessPath = @ProcessPath, Username = @Username" & " where Name = @Name and DeviceID = @DeviceID"
                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As SqlCommand = New SqlCommand
                            scmd.Connection = cn
                            scmd.CommandText = cmd
                            scmd.Parameters.AddWithValue("@DisplayName", If(Asset.DisplayName, ""))
                            scmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            scmd.Parameters.AddWithValue("@StartMode", If(Asset.StartMode, ""))
                            scmd.Parameters.AddWithValue("@State", If(Asset.State, ""))
                            ' Path maps to ProcessPath here as in the insert, so the two methods
                            ' stay consistent.
                            scmd.Parameters.AddWithValue("@ProcessPath", If(Asset.Path, ""))
                            scmd.Parameters.AddWithValue("@Username", If(Asset.Username, ""))
                            scmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            scmd.Parameters.AddWithValue("@DeviceID", If(Asset.DeviceID, ""))
                            ' The row count is discarded, so updating a service that was never
                            ' added still returns True.
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Update_Asset_SW_WindowsServices : Writing Data failed ", ex.Message)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' MySQL form of the same update, without the lock hint.
                cmd = "UPDATE Asset_SW_WindowsServices set DisplayName = @DisplayName, Description = @Description, StartMode = @StartMode, State = @State, ProcessPath = @ProcessPath, Username = @Username" & " where Name = @Name and DeviceID = @DeviceID"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As MySqlCommand = New MySqlCommand
                            scmd.Connection = cn
                            scmd.CommandText = cmd
                            scmd.Parameters.AddWithValue("@DisplayName", If(Asset.DisplayName, ""))
                            scmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            scmd.Parameters.AddWithValue("@StartMode", If(Asset.StartMode, ""))
                            scmd.Parameters.AddWithValue("@State", If(Asset.State, ""))
                            scmd.Parameters.AddWithValue("@ProcessPath", If(Asset.Path, ""))
                            scmd.Parameters.AddWithValue("@Username", If(Asset.Username, ""))
                            ' The key parameters use the same empty-string substitution as the SET
                            ' values.
                            scmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            scmd.Parameters.AddWithValue("@DeviceID", If(Asset.DeviceID, ""))
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Only ex.Message is passed on to the event.
                    RaiseEvent LogDBError("Update_Asset_SW_WindowsServices : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            If DebugDBClass Then
                RaiseEvent LogDBError("Update_Asset_SW_FeatureRole ", ex.Message)
            End If
            ' Any exception outside the provider blocks ends in False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Add an IPv4 Route to the LogDB
    ''' </summary>
    ''' <param name="Asset">Route with a valid value for Asset.deviceID</param>
    ''' <returns>True if command was successful otherwise false</returns>
    Public Function Add_Asset_NET_IPv4Routes(ByVal Asset As Asset_NET_RouteIPv4) As Boolean Implements LogDbClass.Add_Asset_NET_IPv4Routes
        ' A missing route returns False before the database type is even looked at.
        Try
            If IsNothing(Asset) Then
                Return False
            End If

            ' This asset type exposes its device key as deviceID; an empty one rejects the route.
            If String.IsNullOrEmpty(Asset.deviceID) Then
                Return False
            End If

            Dim cmd As String


            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The Netmask property is written to the Mask column and rows go into
                ' Asset_NET_RoutetableIPv4; as with the other inserts, a repeated call adds
                ' another row.
                cmd = "INSERT INTO Asset_NET_RoutetableIPv4 (DeviceID, Name, Destination, Mask, Gateway, Metric) " & "VALUES (@DeviceID,@Name,@Destination,@Mask,@Gateway,@Metric)"

                Try
                    Using cn As New SqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As SqlCommand = New SqlCommand
                            scmd.Connection = cn
                            scmd.CommandText = cmd
                            ' Only DeviceID and Name get the Nothing-to-"" substitution.
                            scmd.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, ""))
                            scmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            ' Destination, Netmask, Gateway and Metric are passed as they are, so
                            ' the parameter type AddWithValue infers follows their runtime types.
                            scmd.Parameters.AddWithValue("@Destination", Asset.Destination)
                            scmd.Parameters.AddWithValue("@Mask", Asset.Netmask)
                            scmd.Parameters.AddWithValue("@Gateway", Asset.Gateway)
                            scmd.Parameters.AddWithValue("@Metric", Asset.Metric)
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    ' True after ExecuteNonQuery finishes; the inserted-row count is not checked.
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Add_Asset_NET_IPv4Routes : Writing Data failed ", ex.Message)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same statement and parameters as the SQL Server branch.
                cmd = "INSERT INTO Asset_NET_RoutetableIPv4 (DeviceID, Name, Destination, Mask, Gateway, Metric) " & "VALUES (@DeviceID,@Name,@Destination,@Mask,@Gateway,@Metric)"
                Try
                    Using cn As New MySqlConnection(mConnectionsString)
                        cn.Open()
                        Using scmd As MySqlCommand = New MySqlCommand
                            scmd.Connection = cn
                            scmd.CommandText = cmd
                            scmd.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, ""))
                            scmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            scmd.Parameters.AddWithValue("@Destination", Asset.Destination)
                            scmd.Parameters.AddWithValue("@Mask", Asset.Netmask)
                            scmd.Parameters.AddWithValue("@Gateway", Asset.Gateway)
                            scmd.Parameters.AddWithValue("@Metric", Asset.Metric)
                            scmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Failure is reported and turned into False as in the other MySQL writes.
                    RaiseEvent LogDBError("Add_Asset_NET_IPv4Routes : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Reached only for errors outside the provider blocks; these are reported only when
            ' DebugDBClass is set.
            If DebugDBClass Then
                RaiseEvent LogDBError("Add_Asset_NET_IPv4Routes ", ex.Message)
            End If
            Return False
        End Try
    End Function

#End Region

End Class
