' Reads and writes hardware asset rows for computer systems and logical disks in either SQL Server
' or MySQL. On each call it picks the provider from the configured database type. Each method
' opens its own connection from the shared connection string, runs one parameterized statement and
' disposes the connection, command and adapter before it returns, so no connection state is kept
' between calls. Logical disks are keyed on the DeviceID and Name pair:
' CheckIfExist_Asset_HW_LogicalDisk answers whether that pair is stored, and the caller then picks
' Add_Asset_HW_LogicalDisk or Update_Asset_HW_LogicalDisk. Exceptions are caught inside each
' method and turned into False or Nothing, and most catch blocks raise LogDBError with a label and
' the exception text.
Imports MySql.Data.MySqlClient
Imports PelbeVel

Partial Public Class LogDB
    Implements mdInterface.LogDbClass



#Region "Asset_HW_ComputerSystem"


    ''' <summary>
    ''' Returns True for a non-empty DeviceID that has one or more rows. Every failure, and an
    ''' empty id, gives False.
    ''' </summary>
    Public Function CheckIfExist_Asset_HW_Computersytem(DeviceID As String) As Boolean Implements mdInterface.LogDbClass.CheckIfExist_Asset_HW_Computersytem
        ' The DataSet is created once and filled by whichever provider branch runs. The SQL Server
        ' branch clears the reference in its Finally, which does not affect the MySQL branch
        ' because only one database type can match.
        Dim dbdata As DataSet = New DataSet
        Dim sql As String = ""
        Try
            ' This check runs before any connection is opened, so a Nothing or empty id costs no
            ' database round trip.
            If String.IsNullOrEmpty(DeviceID) Then Return False

            ' The provider branches are separate If blocks, not ElseIf. Every path through the SQL
            ' Server block returns, so the MySQL block is reached only when the type is not MSSQL.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                sql = "Select DeviceID from Asset_HW_ComputerSystem where DeviceID = @DeviceID"
                Try
                    ' The Using blocks close and dispose the connection, command and adapter even
                    ' when a Return inside them leaves the method early.
                    Using dbcon As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, dbcon)
                            ' AddWithValue infers the parameter type from the .NET String passed
                            ' in, so the id is sent as text and never spliced into the SQL.
                            dbcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using dbadapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
                                dbadapter.SelectCommand = dbcmd
                                ' Fill runs the SELECT and loads its result set into dbdata as its
                                ' first table, which the row count below reads.
                                dbadapter.Fill(dbdata)
                                ' One or more rows count as existing, so two rows with the same
                                ' DeviceID do not make a caller insert a third.
                                If dbdata.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' SQL Server read failures are always reported, with the full exception text.
                    ' MySQL failures below are reported with the message only.
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_Computersytem : reading data failed ", ex.ToString)
                    ' A failed read returns the same False as a missing record, so the LogDBError
                    ' event is the only sign that the query did not run.
                    Return False
                Finally
                    ' Finally runs after either Return above, so the DataSet reference is dropped
                    ' on success and on failure.
                    dbdata = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The statement text matches the SQL Server one, since both providers here accept
                ' named parameters with the @ prefix.
                sql = "Select DeviceID from Asset_HW_ComputerSystem where DeviceID = @DeviceID"
                Try
                    Using dbcon As MySqlConnection = New MySqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As MySqlCommand = New MySqlCommand(sql, dbcon)
                            dbcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using dbadapter As MySqlDataAdapter = New MySqlDataAdapter
                                dbadapter.SelectCommand = dbcmd
                                dbadapter.Fill(dbdata)
                                If dbdata.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' This is always reported, so a connection or query failure can be told apart
                    ' from a missing record in the log.
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_Computersytem", ex.Message)
                    Return False
                End Try
            End If
            ' This is reached only when the database type is neither MSSQL nor MYSQL, and it
            ' reports no event.
            Return False
        Catch ex As Exception
            ' The outer handler returns False without raising LogDBError, so a failure outside the
            ' provider blocks goes unreported.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds one Asset_HW_ComputerSystem from the row with the given DeviceID, or returns Nothing.
    ''' It needs exactly one matching row: if "PC01" is stored twice, this returns Nothing even
    ''' though CheckIfExist_Asset_HW_Computersytem returns True for the same id.
    ''' </summary>
    Public Function Get_Asset_HW_ComputerSystem(DeviceID As String) As Asset_HW_ComputerSystem Implements mdInterface.LogDbClass.Get_Asset_HW_ComputerSystem
        Dim dbdata As DataSet = New DataSet
        Dim sql As String = ""
        Try

            If mDBDatabaseType = DatabaseType.MSSQL Then
                sql = "Select DeviceID, Name, Domain, Model, Manufacturer, LogicalProcessors, ProcessorCores, PhysicalMemory, DomainRole from Asset_HW_ComputerSystem where DeviceID = @DeviceID"
                Try
                    Using dbcon As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, dbcon)
                            ' A Nothing DeviceID becomes an empty string and the query still runs,
                            ' matching only rows with an empty DeviceID. This differs from
                            ' CheckIfExist_Asset_HW_Computersytem, which returns early.
                            dbcmd.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using dbadapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
                                dbadapter.SelectCommand = dbcmd
                                dbadapter.Fill(dbdata)
                                ' When the table is present, the row count alone decides between a
                                ' result and Nothing.
                                If IsNothing(dbdata.Tables(0)) = False Then
                                    ' Zero rows and two or more rows both fall to the Else branch
                                    ' and return Nothing, so a caller cannot tell a missing record
                                    ' from a duplicated one.
                                    If dbdata.Tables(0).Rows.Count = 1 Then
                                        Dim dbrow As DataRow = dbdata.Tables(0).Rows(0)
                                        ' This guard returns Nothing before any field is copied if
                                        ' the first row reference is empty.
                                        If IsNothing(dbrow) Then Return Nothing

                                        ' Fields are read by ordinal in the order of the SELECT
                                        ' list: DeviceID 0, Name 1, Domain 2, Model 3,
                                        ' Manufacturer 4, LogicalProcessors 5, ProcessorCores 6,
                                        ' PhysicalMemory 7, DomainRole 8. Reordering the column
                                        ' list means renumbering every index below.
                                        Dim reVal As Asset_HW_ComputerSystem = New Asset_HW_ComputerSystem
                                        ' DeviceID has no DBNull check. A DBNull value would give
                                        ' an empty string through ToString.
                                        reVal.deviceID = dbrow(0).ToString
                                        ' Each text column maps DBNull to an empty string, so the
                                        ' returned object never carries DBNull in these fields.
                                        If IsDBNull(dbrow(1)) = False Then reVal.Name = dbrow(1).ToString Else reVal.Name = ""
                                        If IsDBNull(dbrow(2)) = False Then reVal.Domain = dbrow(2).ToString Else reVal.Domain = ""
                                        If IsDBNull(dbrow(3)) = False Then reVal.Model = dbrow(3).ToString Else reVal.Model = ""
                                        If IsDBNull(dbrow(4)) = False Then reVal.Manufacturer = dbrow(4).ToString Else reVal.Manufacturer = ""
                                        ' The raw column value is assigned without an explicit
                                        ' conversion, and DBNull becomes 0. ProcessorCores at
                                        ' ordinal 6 goes into the Cores property.
                                        If IsDBNull(dbrow(5)) = False Then reVal.LogicalProcessors = dbrow(5) Else reVal.LogicalProcessors = 0
                                        If IsDBNull(dbrow(6)) = False Then reVal.Cores = dbrow(6) Else reVal.Cores = 0
                                        If IsDBNull(dbrow(7)) = False Then reVal.PhysicalMemory = dbrow(7) Else reVal.PhysicalMemory = 0
                                        ' DomainRole is read back as text through ToString,
                                        ' whatever type the column stores.
                                        If IsDBNull(dbrow(8)) = False Then reVal.DomainRole = dbrow(8).ToString Else reVal.DomainRole = ""

                                        Return reVal
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    ' Every branch inside the Using blocks has its own Return, and this final
                    ' Return Nothing closes the success path.
                    Return Nothing
                Catch ex As Exception
                    ' This is reported in every mode, as is the MySQL branch below.
                    RaiseEvent LogDBError("Get_Asset_HW_ComputerSystem : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Runs after any of the Returns above and drops the DataSet reference.
                    dbdata = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The column list and its order match the SQL Server query, so the same ordinals
                ' apply to the MySQL row below.
                sql = "Select DeviceID, Name, Domain, Model, Manufacturer, LogicalProcessors, ProcessorCores, PhysicalMemory, DomainRole from Asset_HW_ComputerSystem where DeviceID = @DeviceID"
                Try
                    Using dbcon As MySqlConnection = New MySqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As MySqlCommand = New MySqlCommand(sql, dbcon)
                            ' As in the SQL Server branch, Nothing is sent as an empty string
                            ' rather than rejected.
                            dbcmd.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            Using dbadapter As MySqlDataAdapter = New MySqlDataAdapter
                                dbadapter.SelectCommand = dbcmd
                                dbadapter.Fill(dbdata)
                                If IsNothing(dbdata.Tables(0)) = False Then
                                    If dbdata.Tables(0).Rows.Count = 1 Then
                                        Dim dbrow As DataRow = dbdata.Tables(0).Rows(0)
                                        If IsNothing(dbrow) Then Return Nothing

                                        ' The mapping repeats the SQL Server branch field for
                                        ' field, so a change to one branch needs the same change
                                        ' in the other.
                                        Dim reVal As Asset_HW_ComputerSystem = New Asset_HW_ComputerSystem
                                        reVal.deviceID = dbrow(0).ToString
                                        If IsDBNull(dbrow(1)) = False Then reVal.Name = dbrow(1).ToString Else reVal.Name = ""
                                        If IsDBNull(dbrow(2)) = False Then reVal.Domain = dbrow(2).ToString Else reVal.Domain = ""
                                        If IsDBNull(dbrow(3)) = False Then reVal.Model = dbrow(3).ToString Else reVal.Model = ""
                                        If IsDBNull(dbrow(4)) = False Then reVal.Manufacturer = dbrow(4).ToString Else reVal.Manufacturer = ""
                                        If IsDBNull(dbrow(5)) = False Then reVal.LogicalProcessors = dbrow(5) Else reVal.LogicalProcessors = 0
                                        If IsDBNull(dbrow(6)) = False Then reVal.Cores = dbrow(6) Else reVal.Cores = 0
                                        If IsDBNull(dbrow(7)) = False Then reVal.PhysicalMemory = dbrow(7) Else reVal.PhysicalMemory = 0
                                        If IsDBNull(dbrow(8)) = False Then reVal.DomainRole = dbrow(8).ToString Else reVal.DomainRole = ""

                                        Return reVal
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return Nothing
                Catch ex As Exception
                    ' The MySQL branch reports only the exception message, without the stack trace
                    ' that the SQL Server branch includes.
                    RaiseEvent LogDBError("Get_Asset_HW_ComputerSystem", ex.Message)
                    Return Nothing
                End Try
            End If

            ' This is reached only for a database type that is neither MSSQL nor MYSQL.
            Return Nothing


        Catch ex As Exception
            ' The outer handler returns Nothing silently, without raising LogDBError.
            Return Nothing
        End Try
    End Function


#End Region

#Region "Asset_HW_LogicalDisk"

    ''' <summary>
    ''' Inserts one disk row and returns True once the statement runs without an exception. It needs
    ''' a non-Nothing Asset with a non-empty deviceID. It does not look for an existing row:
    ''' CheckIfExist_Asset_HW_LogicalDisk is the check for that.
    ''' </summary>
    Public Function Add_Asset_HW_LogicalDisk(Asset As Asset_HW_LogicalDisk) As Boolean Implements mdInterface.LogDbClass.Add_Asset_HW_LogicalDisk
        Try

            If IsNothing(Asset) Then Return False
            If String.IsNullOrEmpty(Asset.deviceID) Then Return False

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The column list and the VALUES list are in the same order, and each value is
                ' bound by parameter name.
                Dim sql As String = "INSERT INTO Asset_HW_LogicalDisk (DeviceID, Name, totalSize, FreeSpace, UsedSpace, Filesystem, MediaType, SerialNumber, Description) VALUES (@DeviceID, @Name, @TotalSize, @FreeSpace, @UsedSpace, @FileSystem, @MediaType, @SerialNumber, @Description)"
                Try
                    Using dbcon As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As New SqlClient.SqlCommand
                            dbcmd.Connection = dbcon
                            dbcmd.CommandText = sql
                            ' deviceID is already known to be non-empty here, so it is passed
                            ' without substitution.
                            dbcmd.Parameters.AddWithValue("@DeviceID", Asset.deviceID)
                            ' Nothing strings become empty strings before binding, so those
                            ' columns receive "" instead of NULL.
                            dbcmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            ' The size values are bound as they are, and AddWithValue takes the
                            ' parameter type from their .NET types.
                            dbcmd.Parameters.AddWithValue("@TotalSize", Asset.Totalsize)
                            dbcmd.Parameters.AddWithValue("@FreeSpace", Asset.FreeSpace)
                            dbcmd.Parameters.AddWithValue("@UsedSpace", Asset.UsedSpace)
                            dbcmd.Parameters.AddWithValue("@FileSystem", If(Asset.FileSystem, ""))
                            ' MediaType is bound as it is, without the empty-string substitution
                            ' used for the text fields.
                            dbcmd.Parameters.AddWithValue("@MediaType", Asset.MediaType)
                            dbcmd.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, ""))
                            dbcmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            ' The affected-row count is discarded, and reaching the next line is
                            ' what makes the result True.
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Add_Asset_HW_LogicalDisk : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' The MySQL insert repeats the SQL Server statement and bindings, so both branches
            ' must be kept in step.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sql As String = "INSERT INTO Asset_HW_LogicalDisk (DeviceID, Name, totalSize, FreeSpace, UsedSpace, Filesystem, MediaType, SerialNumber, Description) VALUES (@DeviceID, @Name, @TotalSize, @FreeSpace, @UsedSpace, @FileSystem, @MediaType, @SerialNumber, @Description)"
                Try
                    Using dbcon As MySqlConnection = New MySqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As New MySqlCommand
                            dbcmd.Connection = dbcon
                            dbcmd.CommandText = sql
                            dbcmd.Parameters.AddWithValue("@DeviceID", Asset.deviceID)
                            dbcmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            dbcmd.Parameters.AddWithValue("@TotalSize", Asset.Totalsize)
                            dbcmd.Parameters.AddWithValue("@FreeSpace", Asset.FreeSpace)
                            dbcmd.Parameters.AddWithValue("@UsedSpace", Asset.UsedSpace)
                            dbcmd.Parameters.AddWithValue("@FileSystem", If(Asset.FileSystem, ""))
                            dbcmd.Parameters.AddWithValue("@MediaType", Asset.MediaType)
                            dbcmd.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, ""))
                            dbcmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' The MySQL insert reports failures in every mode, the same as the SQL Server
                    ' branch.
                    RaiseEvent LogDBError("Add_Asset_HW_LogicalDisk : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Only a failure outside the provider blocks reaches here, and it is reported only
            ' when DebugDBClass is set. For a database type that matches neither branch, the
            ' function ends without a Return and yields the Boolean default, False.
            If DebugDBClass Then RaiseEvent LogDBError("Add_Asset_HW_LogicalDisk ", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the disk rows that match both DeviceID and Name. It returns True when the statement
    ''' runs, even if no row matched, because the affected-row count is not read.
    ''' </summary>
    Public Function Delete_Asset_HW_LogicalDisk(DeviceID As String, Name As String) As Boolean Implements mdInterface.LogDbClass.Delete_Asset_HW_LogicalDisk
        Try

            ' Only DeviceID is required. A Nothing Name is turned into an empty string below, so
            ' it removes only rows whose Name is empty.
            If String.IsNullOrEmpty(DeviceID) Then Return False

            ' The provider is chosen through SelectedDatabaseType here, while the other methods in
            ' this class read mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                Dim sql As String = "Delete from Asset_HW_LogicalDisk where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using dbcon As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, dbcon)
                            dbcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            dbcmd.Parameters.AddWithValue("@Name", If(Name, ""))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' A SQL Server delete failure is always reported.
                    RaiseEvent LogDBError("Delete_Asset_HW_LogicalDisk : Delete data failed ", ex.Message)
                    Return False
                End Try
            End If

            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim sql As String = "Delete from Asset_HW_LogicalDisk where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using dbcon As MySqlConnection = New MySqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As MySqlCommand = New MySqlCommand(sql, dbcon)
                            dbcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            dbcmd.Parameters.AddWithValue("@Name", If(Name, ""))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' A MySQL delete failure is reported only when DebugDBClass is set, so without
                    ' it the only signal is the False result.
                    If DebugDBClass Then RaiseEvent LogDBError("Delete_Asset_HW_LogicalDisk", ex.Message)
                    Return False
                End Try
            End If

            ' Return Nothing in a Boolean function yields False, so an unmatched database type
            ' reports failure.
            Return Nothing
        Catch ex As Exception
            ' The outer handler returns False without raising any event.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites the measured fields of the disk row that matches the DeviceID and Name pair.
    ''' Those two keys themselves are never changed. It returns True when the statement runs, even
    ''' if no row matched, so a caller should confirm the row exists first.
    ''' </summary>
    Public Function Update_Asset_HW_LogicalDisk(Asset As Asset_HW_LogicalDisk) As Boolean Implements mdInterface.LogDbClass.Update_Asset_HW_LogicalDisk
        Try

            ' Unlike Add_Asset_HW_LogicalDisk, an empty deviceID is not rejected here. It is bound
            ' as an empty string and matches only rows with that key.
            If IsNothing(Asset) Then Return False

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The ROWLOCK table hint asks SQL Server for row-level locks on the update. The
                ' MySQL statement below has no hint.
                Dim sql As String = "UPDATE Asset_HW_LogicalDisk with (ROWLOCK) set TotalSize = @TotalSize, FreeSpace = @FreeSpace, UsedSpace = @UsedSpace, FileSystem = @FileSystem, MediaType = @MediaType, SerialNumber = @SerialNumber, Description = @Description where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using dbcon As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As New SqlClient.SqlCommand
                            dbcmd.Connection = dbcon
                            dbcmd.CommandText = sql
                            ' The parameters are named, so the order in which they are added does
                            ' not have to match their order in the statement.
                            dbcmd.Parameters.AddWithValue("@TotalSize", Asset.Totalsize)
                            dbcmd.Parameters.AddWithValue("@FreeSpace", Asset.FreeSpace)
                            dbcmd.Parameters.AddWithValue("@UsedSpace", Asset.UsedSpace)
                            dbcmd.Parameters.AddWithValue("@FileSystem", If(Asset.FileSystem, ""))
                            dbcmd.Parameters.AddWithValue("@MediaType", Asset.MediaType)
                            dbcmd.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, ""))
                            dbcmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            ' The key parameters fall back to empty strings, so a Nothing key
                            ' looks for rows with empty keys instead of raising an error.
                            dbcmd.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, ""))
                            dbcmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' A SQL Server update failure is always reported with the exception message.
                    RaiseEvent LogDBError("Update_Asset_HW_LogicalDisk : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The SET list and WHERE clause match the SQL Server statement apart from the lock
                ' hint.
                Dim sql As String = "UPDATE Asset_HW_LogicalDisk set TotalSize = @TotalSize, FreeSpace = @FreeSpace, UsedSpace = @UsedSpace, FileSystem = @FileSystem, MediaType = @MediaType, SerialNumber = @SerialNumber, Description = @Description where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using dbcon As MySqlConnection = New MySqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As New MySqlCommand
                            dbcmd.Connection = dbcon
                            dbcmd.CommandText = sql
                            dbcmd.Parameters.AddWithValue("@TotalSize", Asset.Totalsize)
                            dbcmd.Parameters.AddWithValue("@FreeSpace", Asset.FreeSpace)
                            dbcmd.Parameters.AddWithValue("@UsedSpace", Asset.UsedSpace)
                            dbcmd.Parameters.AddWithValue("@FileSystem", If(Asset.FileSystem, ""))
                            dbcmd.Parameters.AddWithValue("@MediaType", Asset.MediaType)
                            dbcmd.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, ""))
                            dbcmd.Parameters.AddWithValue("@Description", If(Asset.Description, ""))
                            dbcmd.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, ""))
                            dbcmd.Parameters.AddWithValue("@Name", If(Asset.Name, ""))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' A MySQL update failure is also reported in every mode.
                    RaiseEvent LogDBError("Update_Asset_HW_LogicalDisk : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' This handler reports only in debug mode. A database type that matches neither branch
            ' falls off the end and returns False.
            If DebugDBClass Then RaiseEvent LogDBError("Update_Asset_HW_LogicalDisk ", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when one or more rows match both DeviceID and Name. Every failure returns
    ''' False, the same as a missing pair, and is reported through LogDBError.
    ''' </summary>
    Public Function CheckIfExist_Asset_HW_LogicalDisk(DeviceID As String, Name As String) As Boolean Implements mdInterface.LogDbClass.CheckIfExist_Asset_HW_LogicalDisk
        Dim dbdata As DataSet = New DataSet
        Dim sql As String = ""
        Try
            If String.IsNullOrEmpty(DeviceID) Then Return False
            ' Both keys must be non-empty, which is stricter than Delete_Asset_HW_LogicalDisk,
            ' where a Nothing Name is accepted.
            If String.IsNullOrEmpty(Name) Then Return False

            If mDBDatabaseType = DatabaseType.MSSQL Then
                sql = "Select DeviceID from Asset_HW_LogicalDisk where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using dbcon As SqlClient.SqlConnection = New SqlClient.SqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, dbcon)
                            ' Both keys are bound as they are, because the checks above have
                            ' already ruled out Nothing and empty values.
                            dbcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            dbcmd.Parameters.AddWithValue("@Name", Name)
                            Using dbadapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
                                dbadapter.SelectCommand = dbcmd
                                dbadapter.Fill(dbdata)
                                ' One or more rows count as existing. If the pair DeviceID "PC01"
                                ' with Name "C:" is stored twice, this still returns True, so
                                ' Add_Asset_HW_LogicalDisk is not asked to add another copy.
                                If dbdata.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The SQL Server branch reports the full exception text, including the stack
                    ' trace.
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_LogicalDisk : reading data failed ", ex.ToString)
                    Return False
                Finally
                    ' Finally runs after both Returns and on failure, and releases the DataSet.
                    dbdata = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The MySQL query matches the SQL Server one, so both providers apply the same
                ' test.
                sql = "Select DeviceID from Asset_HW_LogicalDisk where DeviceID = @DeviceID and Name = @Name"
                Try
                    Using dbcon As MySqlConnection = New MySqlConnection(mConnectionsString)
                        dbcon.Open()
                        Using dbcmd As MySqlCommand = New MySqlCommand(sql, dbcon)
                            dbcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            dbcmd.Parameters.AddWithValue("@Name", Name)
                            Using dbadapter As MySqlDataAdapter = New MySqlDataAdapter
                                dbadapter.SelectCommand = dbcmd
                                dbadapter.Fill(dbdata)
                                If dbdata.Tables(0).Rows.Count >= 1 Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The MySQL branch reports only the exception message.
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_LogicalDisk", ex.Message)
                    Return False
                End Try
            End If
            ' Reached only for a database type that is neither MSSQL nor MYSQL, which gives False
            ' with no event.
            Return False
        Catch ex As Exception
            ' The outer handler returns False silently, so a caller cannot tell an unexpected
            ' failure from an absent disk.
            Return False
        End Try
    End Function

#End Region

End Class
