' Reads a device's physical-entity inventory rows, and inserts, updates and deletes its
' computer-system rows, for either a SQL Server or a MySQL backend. Each public method checks the
' configured database type and runs the same statement through the matching ADO.NET provider. Each
' call opens its own connection from mConnectionsString and works synchronously. No connection or
' transaction is shared between calls, so the methods can be called in any order. Failures do not
' reach the caller: they come back as Nothing or False, and some are also reported through the
' LogDBError event.
Imports System.Data.SqlClient
Imports PelbeVel
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Returns every stored entity row for DeviceID, optionally narrowed to one entPhysicalClass
    ''' value. entClass 0 means no class filter, so rows whose class is 0 cannot be requested on
    ''' their own. The result is Nothing, never an empty list, when no row matches, when reading or
    ''' converting fails, or when the configured type is neither MSSQL nor MYSQL. Callers must
    ''' therefore test for Nothing before iterating.
    ''' </summary>
    Public Function Get_Asset_EntityPhysicalByDeviceID(DeviceID As String, Optional entClass As Integer = 0) As List(Of SNMP_CiscoEntityPhysical)
        Dim cmdText As String
        ' Despite its name this is a DataSet: Fill adds the query result to it as Tables(0), and
        ' that is the only table read.
        Dim objDataTable As New DataSet
        ' Filled row by row and returned only when the query yields at least one row.
        Dim assetsEntPhysical As New List(Of SNMP_CiscoEntityPhysical)

        ' The outer handler catches anything thrown outside the per-provider blocks and returns
        ' Nothing without raising LogDBError.
        Try
            ' SQL Server branch; every path through it returns, so control never falls through to
            ' the MySQL check below.
            If (mDBDatabaseType = DatabaseType.MSSQL) Then
                If (entClass = 0) Then
                    ' With entClass = 0 only DeviceID filters the rows, and it is bound as a
                    ' parameter.
                    cmdText = "Select DeviceID, entIndex, entPhysicalIndex, entPhysicalDescr, entPhysicalVendorType, entPhysicalContainedIn, entPhysicalClass, entPhysicalParentRelPos, entPhysicalName, entPhysicalHardwareRev, entPhysicalFirmwareRev, entPhysicalSoftwareRev, entPhysicalSerialNum, entPhysicalMfgName, entPhysicalModelName, entPhysicalAlias, entPhysicalAssetID, entPhysicalFRU from Asset_HW_entityPhysical where DeviceID = @DeviceID"
                Else
                    ' The class number is added as literal text rather than as a parameter; for
                    ' example, entClass = 9 ends the statement with "and entPhysicalClass = 9".
                    cmdText = "Select DeviceID, entIndex, entPhysicalIndex, entPhysicalDescr, entPhysicalVendorType, entPhysicalContainedIn, entPhysicalClass, entPhysicalParentRelPos, entPhysicalName, entPhysicalHardwareRev, entPhysicalFirmwareRev, entPhysicalSoftwareRev, entPhysicalSerialNum, entPhysicalMfgName, entPhysicalModelName, entPhysicalAlias, entPhysicalAssetID, entPhysicalFRU from Asset_HW_entityPhysical where DeviceID = @DeviceID and entPhysicalClass = " & entClass
                End If

                Try
                    Using Connection As New SqlConnection(mConnectionsString)
                        ' The Using blocks close the connection, command and adapter on every
                        ' exit, including the Return statements nested inside them.
                        Connection.Open() ' do not use by async... has to be in sync...
                        Using commandSQL As New SqlCommand(cmdText, Connection)
                            ' A Nothing DeviceID is sent as an empty string, so the query then
                            ' matches only rows stored with an empty DeviceID.
                            commandSQL.Parameters.AddWithValue("@DeviceID", If(DeviceID, String.Empty))
                            Using dbAdapter = New SqlDataAdapter
                                dbAdapter.SelectCommand = commandSQL
                                ' Fill opens no second connection here because the command already
                                ' carries the open one; the result lands in
                                ' objDataTable.Tables(0).
                                dbAdapter.Fill(objDataTable)
                                ' check sanity
                                If Not IsNothing(objDataTable.Tables(0)) Then
                                    ' An empty result returns Nothing instead of the empty list,
                                    ' so "no rows" and "error" look the same to the caller.
                                    If objDataTable.Tables(0).Rows.Count > 0 Then
                                        For Each row As DataRow In objDataTable.Tables(0).Rows
                                            If Not IsNothing(row) Then
                                                Dim assetEntPhysical As New SNMP_CiscoEntityPhysical
                                                ' Columns are read by position, so the ordinals must
                                                ' stay in step with the SELECT list above;
                                                ' reordering that list would shift every field.
                                                ' DeviceID is the one field left at its default when
                                                ' NULL, while the others get 0 or "".
                                                If Not IsDBNull(row(0)) Then
                                                    assetEntPhysical.DeviceID = row(0).ToString
                                                End If
                                                If Not IsDBNull(row(1)) Then
                                                    ' CInt converts the boxed numeric value directly; a
                                                    ' value outside the Integer range throws, and the
                                                    ' catch below then discards the whole result.
                                                    assetEntPhysical.Index = CInt(row(1))
                                                Else
                                                    assetEntPhysical.Index = 0
                                                End If
                                                If Not IsDBNull(row(2)) Then
                                                    assetEntPhysical.entPhysicalIndex = CInt(row(2))
                                                Else
                                                    assetEntPhysical.entPhysicalIndex = 0
                                                End If
                                                If Not IsDBNull(row(3)) Then
                                                    assetEntPhysical.entPhysicalDescr = row(3).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalDescr = ""
                                                End If
                                                If Not IsDBNull(row(4)) Then
                                                    assetEntPhysical.entPhysicalVendorType = row(4).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalVendorType = ""
                                                End If
                                                If Not IsDBNull(row(5)) Then
                                                    ' Integer columns fall back to 0 on NULL, so a
                                                    ' stored NULL and a stored 0 cannot be told apart
                                                    ' after mapping.
                                                    assetEntPhysical.entPhysicalContainedIn = CInt(row(5))
                                                Else
                                                    assetEntPhysical.entPhysicalContainedIn = 0
                                                End If
                                                If Not IsDBNull(row(6)) Then
                                                    assetEntPhysical.entPhysicalClass = CInt(row(6))
                                                Else
                                                    assetEntPhysical.entPhysicalClass = 0
                                                End If
                                                If Not IsDBNull(row(7)) Then
                                                    assetEntPhysical.entPhysicalParentRelPos = CInt(row(7))
                                                Else
                                                    assetEntPhysical.entPhysicalParentRelPos = 0
                                                End If
                                                If Not IsDBNull(row(8)) Then
                                                    ' Text columns fall back to "" on NULL, so callers
                                                    ' never see Nothing in these string fields.
                                                    assetEntPhysical.entPhysicalName = row(8).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalName = ""
                                                End If
                                                If Not IsDBNull(row(9)) Then
                                                    assetEntPhysical.entPhysicalHardwareRev = row(9).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalHardwareRev = ""
                                                End If
                                                If Not IsDBNull(row(10)) Then
                                                    assetEntPhysical.entPhysicalFirmwareRev = row(10).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalFirmwareRev = ""
                                                End If
                                                If Not IsDBNull(row(11)) Then
                                                    assetEntPhysical.entPhysicalSoftwareRev = row(11).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalSoftwareRev = ""
                                                End If
                                                If Not IsDBNull(row(12)) Then
                                                    assetEntPhysical.entPhysicalSerialNum = row(12).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalSerialNum = ""
                                                End If
                                                If Not IsDBNull(row(13)) Then
                                                    assetEntPhysical.entPhysicalMfgName = row(13).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalMfgName = ""
                                                End If
                                                If Not IsDBNull(row(14)) Then
                                                    assetEntPhysical.entPhysicalModelName = row(14).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalModelName = ""
                                                End If
                                                If Not IsDBNull(row(15)) Then
                                                    assetEntPhysical.entPhysicalAlias = row(15).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalAlias = ""
                                                End If
                                                If Not IsDBNull(row(16)) Then
                                                    assetEntPhysical.entPhysicalAssetID = row(16).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalAssetID = ""
                                                End If
                                                If Not IsDBNull(row(17)) Then
                                                    ' The last ordinal, 17, matches entPhysicalFRU, the
                                                    ' eighteenth column selected.
                                                    assetEntPhysical.entPhysicalFRU = CInt(row(17))
                                                Else
                                                    assetEntPhysical.entPhysicalFRU = 0
                                                End If

                                                ' Every row is added in the order the table returned
                                                ' it; nothing is sorted or removed as a duplicate.
                                                assetsEntPhysical.Add(assetEntPhysical)
                                            End If
                                        Next
                                        ' Returning from inside the Using blocks still disposes
                                        ' the adapter, command and connection before the caller
                                        ' gets the list.
                                        Return assetsEntPhysical
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using ' dbAdapter
                        End Using ' command SQL
                    End Using ' connection
                Catch ex As Exception
                    ' This SQL Server branch always raises the event, and it passes ex.ToString,
                    ' which holds the stack trace, not just the message.
                    RaiseEvent LogDBError("Get_Asset_EntityPhysicalByDeviceID : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Finally runs after the Return values are chosen; it clears only the local
                    ' reference and does not affect the list already being returned.
                    objDataTable = Nothing
                End Try
            End If 'MSSQL
            ' MySQL branch, reached only when the type is not MSSQL. Its statement text is the
            ' same as the SQL Server one, and MySql.Data binds the @DeviceID name too.
            If (mDBDatabaseType = DatabaseType.MYSQL) Then
                If (entClass = 0) Then
                    cmdText = "Select DeviceID, entIndex, entPhysicalIndex, entPhysicalDescr, entPhysicalVendorType, entPhysicalContainedIn, entPhysicalClass, entPhysicalParentRelPos, entPhysicalName, entPhysicalHardwareRev, entPhysicalFirmwareRev, entPhysicalSoftwareRev, entPhysicalSerialNum, entPhysicalMfgName, entPhysicalModelName, entPhysicalAlias, entPhysicalAssetID, entPhysicalFRU from Asset_HW_entityPhysical where DeviceID = @DeviceID"
                Else
                    ' As in the SQL Server branch, the class number is written into the statement
                    ' text, e.g. "and entPhysicalClass = 4".
                    cmdText = "Select DeviceID, entIndex, entPhysicalIndex, entPhysicalDescr, entPhysicalVendorType, entPhysicalContainedIn, entPhysicalClass, entPhysicalParentRelPos, entPhysicalName, entPhysicalHardwareRev, entPhysicalFirmwareRev, entPhysicalSoftwareRev, entPhysicalSerialNum, entPhysicalMfgName, entPhysicalModelName, entPhysicalAlias, entPhysicalAssetID, entPhysicalFRU from Asset_HW_entityPhysical where DeviceID = @DeviceID and entPhysicalClass = " & entClass
                End If

                Try
                    Using Connection As New MySqlConnection(mConnectionsString)
                        Connection.Open() ' do not use by async... has to be in sync...
                        Using commandSQL As New MySqlCommand(cmdText, Connection)
                            ' A Nothing DeviceID again becomes an empty string before binding.
                            commandSQL.Parameters.AddWithValue("@DeviceID", If(DeviceID, String.Empty))
                            Using dbAdapter = New MySqlDataAdapter
                                dbAdapter.SelectCommand = commandSQL
                                ' The adapter uses the already opened connection from the command;
                                ' the result becomes Tables(0) of the DataSet.
                                dbAdapter.Fill(objDataTable)
                                ' check sanity
                                If Not IsNothing(objDataTable.Tables(0)) Then
                                    ' Zero rows gives Nothing here as well, keeping both providers
                                    ' consistent for the caller.
                                    If objDataTable.Tables(0).Rows.Count > 0 Then
                                        For Each row As DataRow In objDataTable.Tables(0).Rows
                                            If Not IsNothing(row) Then
                                                Dim assetEntPhysical As New SNMP_CiscoEntityPhysical
                                                ' The same positional mapping as above; the SELECT
                                                ' list and these ordinals must change together.
                                                If Not IsDBNull(row(0)) Then
                                                    assetEntPhysical.DeviceID = row(0).ToString
                                                End If
                                                If Not IsDBNull(row(1)) Then
                                                    assetEntPhysical.Index = CInt(row(1))
                                                Else
                                                    assetEntPhysical.Index = 0
                                                End If
                                                If Not IsDBNull(row(2)) Then
                                                    assetEntPhysical.entPhysicalIndex = CInt(row(2))
                                                Else
                                                    assetEntPhysical.entPhysicalIndex = 0
                                                End If
                                                If Not IsDBNull(row(3)) Then
                                                    assetEntPhysical.entPhysicalDescr = row(3).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalDescr = ""
                                                End If
                                                If Not IsDBNull(row(4)) Then
                                                    assetEntPhysical.entPhysicalVendorType = row(4).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalVendorType = ""
                                                End If
                                                If Not IsDBNull(row(5)) Then
                                                    ' Here the integer columns go through their text
                                                    ' form before CInt, so a value such as "12" becomes
                                                    ' 12; text that cannot be read as a number throws,
                                                    ' and one such row makes the whole call return
                                                    ' Nothing.
                                                    assetEntPhysical.entPhysicalContainedIn = CInt(row(5).ToString)
                                                Else
                                                    assetEntPhysical.entPhysicalContainedIn = 0
                                                End If
                                                If Not IsDBNull(row(6)) Then
                                                    assetEntPhysical.entPhysicalClass = CInt(row(6).ToString)
                                                Else
                                                    assetEntPhysical.entPhysicalClass = 0
                                                End If
                                                If Not IsDBNull(row(7)) Then
                                                    assetEntPhysical.entPhysicalParentRelPos = CInt(row(7).ToString)
                                                Else
                                                    assetEntPhysical.entPhysicalParentRelPos = 0
                                                End If
                                                If Not IsDBNull(row(8)) Then
                                                    assetEntPhysical.entPhysicalName = row(8).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalName = ""
                                                End If
                                                If Not IsDBNull(row(9)) Then
                                                    assetEntPhysical.entPhysicalHardwareRev = row(9).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalHardwareRev = ""
                                                End If
                                                If Not IsDBNull(row(10)) Then
                                                    assetEntPhysical.entPhysicalFirmwareRev = row(10).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalFirmwareRev = ""
                                                End If
                                                If Not IsDBNull(row(11)) Then
                                                    assetEntPhysical.entPhysicalSoftwareRev = row(11).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalSoftwareRev = ""
                                                End If
                                                If Not IsDBNull(row(12)) Then
                                                    assetEntPhysical.entPhysicalSerialNum = row(12).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalSerialNum = ""
                                                End If
                                                If Not IsDBNull(row(13)) Then
                                                    assetEntPhysical.entPhysicalMfgName = row(13).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalMfgName = ""
                                                End If
                                                If Not IsDBNull(row(14)) Then
                                                    assetEntPhysical.entPhysicalModelName = row(14).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalModelName = ""
                                                End If
                                                If Not IsDBNull(row(15)) Then
                                                    assetEntPhysical.entPhysicalAlias = row(15).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalAlias = ""
                                                End If
                                                If Not IsDBNull(row(16)) Then
                                                    assetEntPhysical.entPhysicalAssetID = row(16).ToString
                                                Else
                                                    assetEntPhysical.entPhysicalAssetID = ""
                                                End If
                                                If Not IsDBNull(row(17)) Then
                                                    ' entPhysicalFRU is converted through its text form
                                                    ' like the other integer fields of this branch.
                                                    assetEntPhysical.entPhysicalFRU = CInt(row(17).ToString)
                                                Else
                                                    assetEntPhysical.entPhysicalFRU = 0
                                                End If

                                                ' Rows are kept in the order MySQL returned them.
                                                assetsEntPhysical.Add(assetEntPhysical)
                                            End If
                                        Next
                                        ' Disposal of the adapter, command and connection still
                                        ' happens on this return.
                                        Return assetsEntPhysical
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using ' dbAdapter 
                        End Using ' command SQL
                    End Using
                Catch ex As Exception
                    ' Unlike the SQL Server branch, a MySQL read failure is reported only while
                    ' DebugDBClass is True; otherwise it is silent apart from the Nothing result.
                    If (DebugDBClass = True) Then
                        RaiseEvent LogDBError("Get_Asset_EntityPhysicalByDeviceID", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If
            ' Reached only when the configured type matches neither branch.
            Return Nothing
        Catch ex As Exception
            ' Unexpected errors outside the provider blocks are swallowed without any event.
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Inserts one computer-system row built from Asset and returns True once the INSERT runs
    ''' without throwing. It returns False for a Nothing Asset, an empty or Nothing deviceID, an
    ''' unknown database type, or any database error. The affected-row count is not checked. If the
    ''' table rejects the row, for example over a key it enforces, that shows up only as an
    ''' exception mapped to False.
    ''' </summary>
    Public Function Add_Asset_HW_ComputerSystem(Asset As Asset_HW_ComputerSystem) As Boolean
        Try
            If IsNothing(Asset) Then
                Return False
            End If
            ' deviceID is the one field required to be non-empty; every other text field may be
            ' Nothing and is stored as an empty string.
            If String.IsNullOrEmpty(Asset.deviceID) Then
                Return False
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The three numeric values are spliced into the VALUES list as text, while the
                ' text fields are bound as parameters. For example, LogicalProcessors 8, Cores 4
                ' and PhysicalMemory 16384 give "...,@Manufacturer,8,4,16384,@DomainRole)".
                Dim cmdText As String = "INSERT INTO Asset_HW_ComputerSystem (DeviceID, Name, Domain, Model, Manufacturer, LogicalProcessors, ProcessorCores, PhysicalMemory, DomainRole) VALUES (@DeviceID,@Name,@Domain,@Model,@Manufacturer," & Asset.LogicalProcessors & "," & Asset.Cores & "," & Asset.PhysicalMemory & ",@DomainRole)"

                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using command As New SqlCommand
                            command.Connection = sqlConnection
                            command.CommandText = cmdText
                            ' DeviceID is already known to be non-empty here; the If fallback only
                            ' mirrors the handling of the other text fields.
                            command.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, String.Empty))
                            command.Parameters.AddWithValue("@Name", If(Asset.Name, String.Empty))
                            command.Parameters.AddWithValue("@Domain", If(Asset.Domain, String.Empty))
                            command.Parameters.AddWithValue("@Model", If(Asset.Model, String.Empty))
                            command.Parameters.AddWithValue("@Manufacturer", If(Asset.Manufacturer, String.Empty))
                            command.Parameters.AddWithValue("@DomainRole", If(Asset.DomainRole, String.Empty))
                            ' Runs the INSERT synchronously on the connection opened just above.
                            command.ExecuteNonQuery()
                        End Using ' command 
                    End Using ' sqlConnection
                    ' True means only that no exception was thrown.
                    Return True
                Catch ex As Exception
                    ' The SQL Server branch always raises LogDBError on a write failure.
                    RaiseEvent LogDBError("Add_Asset_HW_ComputerSystem : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If 'MSSQL
            ' MySQL uses the same statement text, including the spliced numeric values.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim cmdText As String = "INSERT INTO Asset_HW_ComputerSystem (DeviceID, Name, Domain, Model, Manufacturer, LogicalProcessors, ProcessorCores, PhysicalMemory, DomainRole) VALUES (@DeviceID,@Name,@Domain,@Model,@Manufacturer," & Asset.LogicalProcessors & "," & Asset.Cores & "," & Asset.PhysicalMemory & ",@DomainRole)"
                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using command As New MySqlCommand
                            command.Connection = sqlConnection
                            command.CommandText = cmdText
                            command.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, String.Empty))
                            command.Parameters.AddWithValue("@Name", If(Asset.Name, String.Empty))
                            command.Parameters.AddWithValue("@Domain", If(Asset.Domain, String.Empty))
                            command.Parameters.AddWithValue("@Model", If(Asset.Model, String.Empty))
                            command.Parameters.AddWithValue("@Manufacturer", If(Asset.Manufacturer, String.Empty))
                            command.Parameters.AddWithValue("@DomainRole", If(Asset.DomainRole, String.Empty))
                            ' On MySQL the named @ parameters are bound by MySql.Data the same way
                            ' as by SqlClient.
                            command.ExecuteNonQuery()
                        End Using ' command 
                    End Using ' sqlConnection
                    ' As with SQL Server, success means only that ExecuteNonQuery returned without
                    ' throwing.
                    Return True
                Catch ex As Exception
                    ' MySQL insert failures are raised unconditionally here, unlike the MySQL read
                    ' and delete paths, which check DebugDBClass.
                    RaiseEvent LogDBError("Add_Asset_HW_ComputerSystem : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
            ' Reached when the database type is neither MSSQL nor MYSQL; nothing is written.
            Return False
        Catch ex As Exception
            ' Errors outside the provider blocks, such as those from reading Asset's properties,
            ' are reported only in debug mode.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Add_Asset_HW_ComputerSystem ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every computer-system row whose DeviceID equals the argument. It returns True when
    ''' the DELETE runs without error, even if no row matched. Unlike the other methods in this
    ''' file, its branch test reads SelectedDatabaseType, not mDBDatabaseType.
    ''' </summary>
    Public Function Delete_Asset_HW_ComputerSystem(DeviceID As String) As Boolean
        Try
            ' An empty or Nothing id returns False at once, so no unfiltered delete can be issued
            ' through this method.
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If
            If (SelectedDatabaseType = DatabaseType.MSSQL) Then
                Dim cmdText As String = "Delete from Asset_HW_ComputerSystem where DeviceID = @DeviceID"
                Try
                    Using Connection As New SqlConnection(mConnectionsString)
                        Connection.Open() ' do not use by async... has to be in sync...
                        Using commandSQL As New SqlCommand(cmdText, Connection)
                            ' DeviceID is known to be non-empty here and is bound directly.
                            commandSQL.Parameters.AddWithValue("@DeviceID", DeviceID)
                            ' The affected-row count is ignored, so deleting an id that has no row
                            ' still gives True.
                            commandSQL.ExecuteNonQuery()
                        End Using ' command SQL
                    End Using ' connection
                    ' True here covers both "rows removed" and "nothing to remove".
                    Return True
                Catch ex As Exception
                    ' SQL Server delete failures always raise the event.
                    RaiseEvent LogDBError("Delete_Asset_HW_ComputerSystem : Delete data failed ", ex.Message)
                    Return False
                End Try
            End If 'MSSQL
            If (SelectedDatabaseType = DatabaseType.MYSQL) Then
                Dim cmdText As String = "Delete from Asset_HW_ComputerSystem where DeviceID = @DeviceID"
                Try
                    Using Connection As New MySqlConnection(mConnectionsString)
                        ' MySQL path with the same statement; the connection closes on leaving the
                        ' Using block.
                        Connection.Open() ' do not use by async... has to be in sync...
                        Using commandSQL As New MySqlCommand(cmdText, Connection)
                            commandSQL.Parameters.AddWithValue("@DeviceID", DeviceID)
                            ' As on SQL Server, the number of deleted rows is not examined.
                            commandSQL.ExecuteNonQuery()
                        End Using ' command SQL
                    End Using ' connection
                    Return True
                Catch ex As Exception
                    ' MySQL delete failures are reported only while DebugDBClass is True.
                    If (DebugDBClass = True) Then
                        RaiseEvent LogDBError("Delete_Asset_HW_ComputerSystem", ex.Message)
                    End If
                    Return False
                End Try
            End If
            ' Returned when SelectedDatabaseType matches neither branch.
            Return False
        Catch ex As Exception
            ' Unexpected errors are swallowed silently and reported only as False.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every field of the row matched by Asset.deviceID and returns True once the UPDATE
    ''' runs without throwing. Unlike the insert, it does not reject an empty deviceID: a Nothing id
    ''' is bound as an empty string and the update then targets rows with an empty DeviceID. No
    ''' insert follows when nothing matches, so a missing device still yields True without creating
    ''' a row.
    ''' </summary>
    Public Function Update_Asset_HW_ComputerSystem(Asset As Asset_HW_ComputerSystem) As Boolean
        Try
            If IsNothing(Asset) Then
                Return False
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The SQL Server text carries the WITH (ROWLOCK) table hint, which asks for
                ' row-level locks; the MySQL text below omits it because MySQL does not accept
                ' that syntax. The numeric counts are spliced in as text, e.g. "LogicalProcessors
                ' = 8, ProcessorCores = 4, PhysicalMemory = 16384, ".
                Dim cmdText As String = "UPDATE Asset_HW_ComputerSystem with (ROWLOCK) set Name = @Name, " & _
                    "Domain = @Domain, " & _
                    "Model = @Model, " & _
                    "Manufacturer = @Manufacturer, " & _
                    "LogicalProcessors = " & Asset.LogicalProcessors & ", " & _
                    "ProcessorCores = " & Asset.Cores & ", " & _
                    "PhysicalMemory = " & Asset.PhysicalMemory & ", " & _
                    "DomainRole = @DomainRole " & _
                    "where DeviceID = @DeviceID"

                Try
                    Using sqlConnection As New SqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using command As New SqlCommand
                            command.Connection = sqlConnection
                            command.CommandText = cmdText
                            ' Parameters are matched by name, so adding them in a different order
                            ' from their appearance in the text has no effect.
                            command.Parameters.AddWithValue("@Name", If(Asset.Name, String.Empty))
                            command.Parameters.AddWithValue("@Domain", If(Asset.Domain, String.Empty))
                            command.Parameters.AddWithValue("@Model", If(Asset.Model, String.Empty))
                            command.Parameters.AddWithValue("@Manufacturer", If(Asset.Manufacturer, String.Empty))
                            command.Parameters.AddWithValue("@DomainRole", If(Asset.DomainRole, String.Empty))
                            ' A Nothing deviceID becomes an empty string; no earlier check rejects
                            ' it in this method.
                            command.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, String.Empty))
                            ' The affected-row count is discarded, so an id with no stored row is
                            ' not reported.
                            command.ExecuteNonQuery()
                        End Using ' command 
                    End Using ' sqlConnection
                    ' True only means no exception was thrown, not that a row changed.
                    Return True
                Catch ex As Exception
                    ' SQL Server update failures always raise the event.
                    RaiseEvent LogDBError("Update_Asset_HW_ComputerSystem : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If 'MSSQL
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same statement without the lock hint; the numeric values are again written into
                ' the text.
                Dim cmdText As String = "UPDATE Asset_HW_ComputerSystem set Name = @Name, " & _
                    "Domain = @Domain, " & _
                    "Model = @Model, " & _
                    "Manufacturer = @Manufacturer, " & _
                    "LogicalProcessors = " & Asset.LogicalProcessors & ", " & _
                    "ProcessorCores = " & Asset.Cores & ", " & _
                    "PhysicalMemory = " & Asset.PhysicalMemory & ", " & _
                    "DomainRole = @DomainRole " & _
                    "where DeviceID = @DeviceID"

                Try
                    Using sqlConnection As New MySqlConnection(mConnectionsString)
                        sqlConnection.Open()
                        Using command As New MySqlCommand
                            command.Connection = sqlConnection
                            command.CommandText = cmdText
                            ' Text fields default to an empty string when Nothing, matching the
                            ' insert's rules.
                            command.Parameters.AddWithValue("@Name", If(Asset.Name, String.Empty))
                            command.Parameters.AddWithValue("@Domain", If(Asset.Domain, String.Empty))
                            command.Parameters.AddWithValue("@Model", If(Asset.Model, String.Empty))
                            command.Parameters.AddWithValue("@Manufacturer", If(Asset.Manufacturer, String.Empty))
                            command.Parameters.AddWithValue("@DomainRole", If(Asset.DomainRole, String.Empty))
                            command.Parameters.AddWithValue("@DeviceID", If(Asset.deviceID, String.Empty))
                            ' Runs the UPDATE synchronously; as on SQL Server, the number of
                            ' matched rows is not inspected.
                            command.ExecuteNonQuery()
                        End Using ' command 
                    End Using ' sqlConnection
                    ' Success here does not confirm that any row matched the DeviceID.
                    Return True
                Catch ex As Exception
                    ' MySQL update failures raise LogDBError without the DebugDBClass check used
                    ' by the read and delete paths.
                    RaiseEvent LogDBError("Update_Asset_HW_ComputerSystem : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
            ' Returned when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return False
        Catch ex As Exception
            ' Errors outside the provider blocks are reported only in debug mode; the caller sees
            ' False either way.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Update_Asset_HW_ComputerSystem ", ex.Message)
            End If
            Return False
        End Try
    End Function

End Class
