' Maintains the links between devices and service contracts in Asset_ServiceContract_Device, and
' the software feature-role rows in Asset_SW_FeatureRole, on either SQL Server or MySQL. Each
' method checks its arguments, then runs one parameterized statement in the SqlClient or
' MySqlClient branch chosen by the database-type setting. Each call opens and disposes its own
' connection from mConnectionsString, so no connection state is kept between calls and the methods
' can be called in any order. Contract methods return an ActionResult: Status tells whether the
' call finished, and StatusText holds the message or the existence answer. Feature-role methods
' return a Boolean.
Option Strict On


Imports MySql.Data.MySqlClient

Imports System.Data.SqlClient

Imports PelbeVel
Imports mdInterface

Partial Public Class LogDB
    Implements LogDbClass

#Region "extension_sw"
    ''' <summary>
    ''' Rows are matched on serial number and ServiceContractId, so the device is removed only from
    ''' the given contract. Success is reported even when no row matched, because the affected row
    ''' count is not read.
    ''' </summary>
    Public Function Delete_Asset_ServiceContract_Device_BySerialNumber(ByVal SerialNumber As String, ByVal ServiceContractId As String) As ActionResult
        ' One ActionResult is filled on every path that returns a value, so callers can always
        ' read Status and StatusText unless the final Return Nothing is reached.
        Dim result As New ActionResult

        ' The outer Try catches anything thrown outside the per-database blocks. It reports the
        ' failure in StatusText without raising LogDBError.
        Try
            ' A missing serial number stops the call before any connection is opened.
            ' ServiceContractId has no such guard.
            If String.IsNullOrEmpty(SerialNumber) = True Then
                result.StatusText = "SerialNumber is Nothing"
                result.Status = False
                Return result
            End If
            ' The branch is chosen by SelectedDatabaseType, while the existence checks below
            ' branch on mDBDatabaseType. A change to how the database type is set must keep both
            ' values in step.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                Dim sqlString As String = "Delete from Asset_ServiceContract_Device where serialNumber = @SerialNumber and ServiceContractID = @ServiceContractID"
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using command As New SqlCommand(sqlString, conn)
                            command.Parameters.AddWithValue("@SerialNumber", SerialNumber)
                            ' A Nothing contract id is turned into an empty string, so the
                            ' parameter always carries a string. Such a call then removes only
                            ' rows whose ServiceContractID is empty, not rows for every contract.
                            command.Parameters.AddWithValue("@ServiceContractID", If(ServiceContractId, ""))
                            ' The affected row count is discarded, so deleting a serial number
                            ' that is not on the contract still reaches the success text below.
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    result.StatusText = "Deleted Device with Serial Number " & SerialNumber & " from ServiceContract " & ServiceContractId
                    result.Status = True
                    Return result
                Catch ex As Exception
                    ' On SQL Server a failed delete raises LogDBError whether or not DebugDBClass
                    ' is set.
                    RaiseEvent LogDBError("Delete_Asset_ServiceContract_Device_BySerialNumber : Delete data failed ", ex.Message)
                    result.StatusText = "Delete_Asset_ServiceContract_Device_BySerialNumber " & ex.Message
                    result.Status = False
                    Return result
                End Try
            End If
            ' This branch has the same statement and parameters as the SQL Server branch, so a
            ' change to the filter must be made in both.
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim sqlstring As String = "Delete from Asset_ServiceContract_Device where serialNumber = @SerialNumber and ServiceContractID = @ServiceContractID"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(sqlstring, connection)
                            command.Parameters.AddWithValue("@SerialNumber", SerialNumber)
                            command.Parameters.AddWithValue("@ServiceContractID", If(ServiceContractId, ""))
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    result.StatusText = "Deleted Device with Serial Number " & SerialNumber & " from ServiceContract " & ServiceContractId
                    result.Status = True
                    Return result
                Catch ex As Exception
                    ' On MySQL the error event is raised only when DebugDBClass is True. The
                    ' failure is still returned in StatusText either way.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Delete_Asset_ServiceContract_Device_BySerialNumber", ex.Message)
                    result.StatusText = "Delete_Asset_ServiceContract_Device_BySerialNumber " & ex.Message
                    result.Status = False
                    Return result
                End Try
            End If
        Catch ex As Exception
            ' For example, an exception thrown while checking the arguments arrives here with
            ' Status False and the exception message.
            result.StatusText = "Delete_Asset_ServiceContract_Device_BySerialNumber " & ex.Message
            result.Status = False
            Return result
        End Try
        ' Reached only when the database type is neither MSSQL nor MYSQL. The caller then gets
        ' Nothing instead of an ActionResult and must check for it before reading Status.
        Return Nothing
    End Function
    ''' <summary>
    ''' Removes every device row linked to one contract in a single statement. For example, a
    ''' contract with three linked devices loses all three, and the call succeeds even if no rows
    ''' existed.
    ''' </summary>
    Public Function Delete_Asset_ServiceContract_Device_BySeviceContractId(ByVal ServiceContractId As String) As ActionResult
        Dim result As New ActionResult

        Try
            ' An empty or Nothing contract id returns a failed result before the delete runs.
            ' Without this guard, the filter could match every row that has an empty
            ' ServiceContractID.
            If String.IsNullOrEmpty(ServiceContractId) = True Then
                result.StatusText = "SerialNumber is Nothing"
                result.Status = False
                Return result
            End If
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' Only ServiceContractId appears in the filter, so device rows are removed
                ' regardless of serial number or DeviceID.
                Dim sqlString As String = "Delete from Asset_ServiceContract_Device where ServiceContractId = @ServiceContractId"
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using command As New SqlCommand(sqlString, conn)
                            command.Parameters.AddWithValue("@ServiceContractId", ServiceContractId)
                            ' The deleted row count is not read, so the result cannot tell an
                            ' emptied contract from one that had no devices.
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    result.StatusText = "Deleted Device with Serial Number " & ServiceContractId & " from ServiceContract " & ServiceContractId
                    result.Status = True
                    Return result
                Catch ex As Exception
                    ' As in the serial-number delete, the SQL Server branch raises LogDBError
                    ' unconditionally.
                    RaiseEvent LogDBError("Delete_Asset_ServiceContract_Device_BySeviceContractId : Delete data failed ", ex.Message)
                    result.StatusText = "Delete_Asset_ServiceContract_Device_BySeviceContractId " & ex.Message
                    result.Status = False
                    Return result
                End Try
            End If
            ' This MySQL branch mirrors the SQL Server statement, so both must change together.
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim sqlstring As String = "Delete from Asset_ServiceContract_Device where ServiceContractId = @ServiceContractId"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(sqlstring, connection)
                            command.Parameters.AddWithValue("@ServiceContractId", ServiceContractId)
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    result.StatusText = "Deleted Device with Serial Number " & ServiceContractId & " from ServiceContract " & ServiceContractId
                    result.Status = True
                    Return result
                Catch ex As Exception
                    ' The error event is gated by DebugDBClass here, but the failed result is
                    ' returned in every case.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Delete_Asset_ServiceContract_Device_BySeviceContractId", ex.Message)
                    result.StatusText = "Delete_Asset_ServiceContract_Device_BySeviceContractId " & ex.Message
                    result.Status = False
                    Return result
                End Try
            End If
        Catch ex As Exception
            result.StatusText = "Delete_Asset_ServiceContract_Device_BySeviceContractId " & ex.Message
            result.Status = False
            Return result
        End Try
        ' Returns Nothing when no supported database type is selected.
        Return Nothing
    End Function
    ''' <summary>
    ''' Looks up which contract a device is linked to. Status True means the query ran; StatusText
    ''' "TRUE" or "FALSE" is the answer, and on "TRUE" the contract id may be in DataString.
    ''' </summary>
    Public Function CheckIfExist_Asset_ServiceContract_Device_ByDeviceID(ByVal DeviceID As String) As ActionResult

        Dim result As New ActionResult
        Dim sqlstring As String
        ' The DataSet receives the single result table that the adapter fills. Only table 0 is
        ' read.
        Dim ds As New DataSet
        Try
            ' An empty DeviceID is reported as a failure (Status False), which callers must not
            ' confuse with a "FALSE" answer, where Status is True.
            If String.IsNullOrEmpty(DeviceID) Then
                result.StatusText = "CheckIfExist_Asset_ServiceContract_Device_ByDeviceID DeviceID is Nothing"
                result.Status = False
                Return result
            End If
            ' The existence checks branch on mDBDatabaseType rather than SelectedDatabaseType.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Column 1 of this select is ServicecontractID, and that index is what is read
                ' back below.
                sqlstring = "Select DeviceID, ServicecontractID from Asset_ServiceContract_Device where DeviceID = @DeviceID"
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using command As New SqlCommand(sqlstring, conn)
                            command.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using adapter As New SqlDataAdapter()
                                adapter.SelectCommand = command
                                ' Fill opens no extra connection here, because the command's
                                ' connection is already open. The command's results become table 0
                                ' of the DataSet.
                                adapter.Fill(ds)
                                ' Only an exact count of one counts as existing. For example, if a
                                ' DeviceID is linked to two contracts, two rows come back and the
                                ' method answers "FALSE" with Status True.
                                If ds.Tables(0).Rows.Count = 1 Then
                                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                                    If IsNothing(dr) = False Then
                                        result.Status = True
                                        result.StatusText = "TRUE"
                                        ' A NULL contract id still yields "TRUE", but with nothing
                                        ' added to DataString. Callers must check that DataString
                                        ' has an entry before indexing it.
                                        If IsDBNull(dr.Item(1)) = False Then
                                            result.DataString.Add(dr.Item(1).ToString)
                                        End If
                                        Return result
                                    Else
                                        result.Status = True
                                        result.StatusText = "FALSE"
                                        Return result
                                    End If
                                Else
                                    ' No matching row, or several matching rows, gives "FALSE"
                                    ' with Status True. That means the lookup itself succeeded.
                                    result.Status = True
                                    result.StatusText = "FALSE"
                                    Return result
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The full exception text, including the stack trace, is sent with the event
                    ' here, while StatusText gets only the message.
                    RaiseEvent LogDBError("CheckIfExist_Asset_ServiceContract_Device_ByDeviceID : reading data failed ", ex.ToString)
                    result.StatusText = "CheckIfExist_Asset_ServiceContract_Device_ByDeviceID " & ex.Message
                    result.Status = False
                    Return result
                Finally
                    ' The Finally block clears the local DataSet reference on the SQL Server path
                    ' after the result has been prepared.
                    ds = Nothing
                End Try
            End If
            ' This branch repeats the single-row rule and column index of the SQL Server branch.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlstring = "Select DeviceID, ServiceContractID from Asset_ServiceContract_Device where DeviceID = @DeviceID"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(sqlstring, connection)
                            command.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using adapter As New MySqlDataAdapter()
                                adapter.SelectCommand = command
                                adapter.Fill(ds)
                                ' As above, a DeviceID on more than one contract answers "FALSE".
                                If ds.Tables(0).Rows.Count = 1 Then
                                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                                    If IsNothing(dr) = False Then
                                        result.Status = True
                                        result.StatusText = "TRUE"
                                        If IsDBNull(dr.Item(1)) = False Then
                                            result.DataString.Add(dr.Item(1).ToString)
                                        End If
                                        Return result
                                    Else
                                        result.Status = True
                                        result.StatusText = "FALSE"
                                        Return result
                                    End If
                                Else
                                    result.Status = True
                                    result.StatusText = "FALSE"
                                    Return result
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' On MySQL the event carries only ex.Message, and only when DebugDBClass is
                    ' True.
                    If DebugDBClass = True Then RaiseEvent LogDBError("CheckIfExist_Asset_ServiceContract_Device_ByDeviceID", ex.Message)
                    result.StatusText = "CheckIfExist_Asset_ServiceContract_Device_ByDeviceID " & ex.Message
                    result.Status = False
                    Return result
                End Try
            End If
            ' Reached only when the database type matches neither branch. The caller then receives
            ' Nothing.
            Return Nothing
        Catch ex As Exception
            result.StatusText = "CheckIfExist_Asset_ServiceContract_Device_ByDeviceID " & ex.Message
            result.Status = False
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Answers whether one serial number is on one given contract. No data is returned, only "TRUE"
    ''' or "FALSE" in StatusText, with Status True whenever the query ran.
    ''' </summary>
    Public Function CheckIfExist_Asset_ServiceContractDevice_In_ServicecontractByID_BySerialNumber(ByVal ServiceContractID As String, ByVal SerialNumber As String) As ActionResult

        Dim result As New ActionResult
        Dim sqlstring As String
        Dim ds As New DataSet
        Try
            ' Only the serial number is required. A Nothing ServiceContractID is allowed and
            ' handled when the parameter is built.
            If String.IsNullOrEmpty(SerialNumber) Then
                result.StatusText = "CheckIfExist_Asset_ServiceContract_Device_BySerialNumber SerialNumber IsNothing"
                result.Status = False
                Return result
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Both the serial number and the contract id must match, so the same serial number
                ' on another contract does not count.
                sqlstring = "Select DeviceID from Asset_ServiceContract_Device where SerialNumber = @SerialNumber and ServiceContractID = @ServiceContractID"
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using command As New SqlCommand(sqlstring, conn)
                            command.Parameters.AddWithValue("@SerialNumber", SerialNumber)
                            ' A Nothing contract id becomes an empty string. The check then looks
                            ' for the serial number among rows with an empty ServiceContractID.
                            command.Parameters.AddWithValue("@ServiceContractID", If(ServiceContractID, String.Empty))
                            Using adapter As New SqlDataAdapter()
                                adapter.SelectCommand = command
                                adapter.Fill(ds)
                                ' As in the DeviceID check, exactly one row gives "TRUE".
                                ' Duplicate rows for the same serial number and contract give
                                ' "FALSE".
                                If ds.Tables(0).Rows.Count = 1 Then
                                    result.StatusText = "TRUE"
                                    result.Status = True
                                    Return result
                                Else
                                    result.StatusText = "FALSE"
                                    result.Status = True
                                    Return result
                                End If
                            End Using

                        End Using
                    End Using
                Catch ex As Exception
                    ' The SQL Server failure path raises the event with the full exception text.
                    RaiseEvent LogDBError("CheckIfExist_Asset_ServiceContract_Device_BySerialNumber : reading data failed ", ex.ToString)
                    result.StatusText = "CheckIfExist_Asset_ServiceContract_Device_BySerialNumber " & ex.Message
                    result.Status = False
                    Return result
                Finally
                    ds = Nothing
                End Try
            End If
            ' This MySQL branch uses the same filter, null handling and single-row rule as the SQL
            ' Server branch.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlstring = "Select DeviceID from Asset_ServiceContract_Device where SerialNumber = @SerialNumber and ServiceContractID = @ServiceContractID"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(sqlstring, connection)
                            command.Parameters.AddWithValue("@SerialNumber", SerialNumber)
                            command.Parameters.AddWithValue("@ServiceContractID", If(ServiceContractID, String.Empty))
                            Using adapter As New MySqlDataAdapter()
                                adapter.SelectCommand = command
                                adapter.Fill(ds)
                                If ds.Tables(0).Rows.Count = 1 Then
                                    result.StatusText = "TRUE"
                                    result.Status = True
                                    Return result
                                Else
                                    result.StatusText = "FALSE"
                                    result.Status = True
                                    Return result
                                End If
                            End Using

                        End Using
                    End Using
                Catch ex As Exception
                    ' The MySQL error event is gated by DebugDBClass.
                    If DebugDBClass = True Then RaiseEvent LogDBError("CheckIfExist_Asset_ServiceContract_Device_BySerialNumber", ex.Message)
                    result.StatusText = "CheckIfExist_Asset_ServiceContract_Device_BySerialNumber " & ex.Message
                    result.Status = False
                    Return result
                End Try
            End If
            ' Returns Nothing when neither database type is selected.
            Return Nothing
        Catch ex As Exception
            result.StatusText = "CheckIfExist_Asset_ServiceContract_Device_BySerialNumber " & ex.Message
            result.Status = False
            Return result
        End Try
    End Function
    'current_ActiveServiceContractID, DeviceID, SerialNumber
    Public Function CheckIfExist_Asset_ServiceContract_Device_BySerialNumber(ByVal SerialNumber As String) As ActionResult
        ' This method has no argument guard. A Nothing serial number is sent as an empty string,
        ' so it searches for rows with an empty SerialNumber.
        Dim result As New ActionResult
        Dim sqlString As String
        Dim ds As New DataSet
        Try
            ' Unlike the previous check, no contract filter is applied, so a serial number is
            ' looked up across all contracts.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                sqlString = "Select ServiceContractID, DeviceID, SerialNumber from Asset_ServiceContract_Device where SerialNumber = @SerialNumber"
                Try
                    Using conn As New SqlConnection(mConnectionsString)
                        conn.Open()
                        Using command As New SqlCommand(sqlString, conn)
                            ' The If operator turns Nothing into an empty string, so the parameter
                            ' always holds a string value.
                            command.Parameters.AddWithValue("@SerialNumber", If(SerialNumber, String.Empty))
                            Using adapter As New SqlDataAdapter()
                                adapter.SelectCommand = command
                                adapter.Fill(ds)
                                ' This check on table 0 is the only path in the file where a
                                ' "FALSE" answer comes with Status False. Callers that treat
                                ' Status False as an error will see that case as one.
                                If IsNothing(ds.Tables(0)) = False Then
                                    ' A serial number linked to two contracts returns two rows.
                                    ' The answer is then "FALSE", so one device on several
                                    ' contracts reads as not found.
                                    If ds.Tables(0).Rows.Count = 1 Then
                                        Dim dr As DataRow = ds.Tables(0).Rows(0)
                                        If IsNothing(dr) = False Then
                                            result.Status = True
                                            result.StatusText = "TRUE"
                                            ' Column 0 here is ServiceContractID. A NULL value
                                            ' gives "TRUE" with DataString left without an entry.
                                            If IsDBNull(dr.Item(0)) = False Then
                                                result.DataString.Add(dr.Item(0).ToString)
                                            End If
                                            Return result
                                        Else
                                            result.Status = True
                                            result.StatusText = "FALSE"
                                            Return result
                                        End If
                                    Else
                                        result.Status = True
                                        result.StatusText = "FALSE"
                                        Return result
                                    End If
                                Else
                                    result.Status = False
                                    result.StatusText = "FALSE"
                                    Return result
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The event receives ex.ToString, and StatusText also appends the SQL text to
                    ' help trace the failing query.
                    RaiseEvent LogDBError("CheckIfExist_Asset_ServiceContract_Device_BySerialNumber : reading data failed ", ex.ToString)
                    result.Status = False
                    result.StatusText = "Error In CheckIfExist_Asset_ServiceContract_Device_BySerialNumber " & ex.Message & " sqlString " & sqlString
                    Return result
                Finally
                    ds = Nothing
                End Try
            End If
            ' The MySQL branch mirrors the SQL Server logic, including the table check and the
            ' column-0 read.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlString = "Select ServiceContractID, DeviceID, SerialNumber from Asset_ServiceContract_Device where SerialNumber = @SerialNumber"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(sqlString, connection)
                            ' The same null-to-empty conversion applies, so both branches search
                            ' for identical values.
                            command.Parameters.AddWithValue("@SerialNumber", If(SerialNumber, String.Empty))
                            Using adapter As New MySqlDataAdapter()
                                adapter.SelectCommand = command
                                adapter.Fill(ds)
                                If IsNothing(ds.Tables(0)) = False Then
                                    If ds.Tables(0).Rows.Count = 1 Then
                                        Dim dr As DataRow = ds.Tables(0).Rows(0)
                                        If IsNothing(dr) = False Then
                                            result.Status = True
                                            result.StatusText = "TRUE"
                                            If IsDBNull(dr.Item(0)) = False Then
                                                result.DataString.Add(dr.Item(0).ToString)
                                            End If
                                            Return result
                                        Else
                                            result.Status = True
                                            result.StatusText = "FALSE"
                                            Return result
                                        End If
                                    Else
                                        result.Status = True
                                        result.StatusText = "FALSE"
                                        Return result
                                    End If
                                Else
                                    result.Status = False
                                    result.StatusText = "FALSE"
                                    Return result
                                End If
                            End Using

                        End Using
                    End Using
                Catch ex As Exception
                    ' Only in debug mode is the MySQL failure raised as an event. StatusText still
                    ' includes the SQL text.
                    If DebugDBClass = True Then RaiseEvent LogDBError("CheckIfExist_Asset_ServiceContract_Device_BySerialNumber", ex.Message)
                    result.Status = False
                    result.StatusText = "Error In CheckIfExist_Asset_ServiceContract_Device_BySerialNumber " & ex.Message & " sqlString " & sqlString
                    Return result
                Finally
                    ds = Nothing
                End Try
            End If
            ' When the database type matches neither branch, Nothing is returned.
            Return Nothing
        Catch ex As Exception
            ' This outer catch handles exceptions outside the query blocks, and its message omits
            ' the SQL text.
            result.Status = False
            result.StatusText = "Error in CheckIfExist_Asset_ServiceContract_Device_BySerialNumber " & ex.Message
            Return result
        End Try
    End Function
    ''' <summary>
    ''' Inserts one feature-role row for a device and reports success as a Boolean, without
    ''' returning details of any error.
    ''' </summary>
    Public Function Add_Asset_SW_FeatureRole(ByVal Asset As Asset_SW_FeatureRole) As Boolean
        Try
            ' A Nothing asset or an empty DeviceID returns False before any connection is opened.
            ' DeviceID is the only field that must have a value.
            If IsNothing(Asset) Then Return False
            If String.IsNullOrEmpty(Asset.DeviceID) Then Return False
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim sqlstring As String = "INSERT INTO Asset_SW_FeatureRole (DeviceID, RoleName, RoleID, ParentRoleID) " &
                 "VALUES (@DeviceID, @RoleName, @RoleID, @ParentRoleID)"
                Try
                    Using connection As SqlConnection = New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using com As New SqlCommand()
                            com.Connection = connection
                            com.CommandText = sqlstring
                            com.Parameters.AddWithValue("@DeviceID", Asset.DeviceID)
                            ' A Nothing RoleName is stored as an empty string. RoleID and
                            ' ParentRoleID are passed exactly as the Asset holds them.
                            com.Parameters.AddWithValue("@RoleName", If(Asset.RoleName, String.Empty))
                            ' No check for an existing row is made before the insert. Whether a
                            ' second insert for the same device and role succeeds depends on the
                            ' table's constraints, and a rejected insert surfaces as a caught
                            ' exception.
                            com.Parameters.AddWithValue("@RoleID", Asset.RoleID)
                            com.Parameters.AddWithValue("@ParentRoleID", Asset.ParentRoleID)
                            com.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' A failed insert on SQL Server raises LogDBError and falls through to Return
                    ' False.
                    RaiseEvent LogDBError("Add_Asset_SW_FeatureRole : Writing Data failed ", ex.Message)
                End Try
                ' Reached only after the catch above, because the success path has already
                ' returned True.
                Return False
            End If
            ' On MySQL, unlike most MySQL branches in this file, the insert error is raised
            ' without checking DebugDBClass.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim sqlstring As String = "INSERT INTO Asset_SW_FeatureRole (DeviceID, RoleName, RoleID, ParentRoleID) " &
             "VALUES (@DeviceID, @RoleName, @RoleID, @ParentRoleID)"
                Try
                    Using connection As MySqlConnection = New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using com As New MySqlCommand()
                            com.Connection = connection
                            com.CommandText = sqlstring
                            com.Parameters.AddWithValue("@DeviceID", Asset.DeviceID)
                            com.Parameters.AddWithValue("@RoleName", If(Asset.RoleName, String.Empty))
                            com.Parameters.AddWithValue("@RoleID", Asset.RoleID)
                            com.Parameters.AddWithValue("@ParentRoleID", Asset.ParentRoleID)
                            com.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Add_Asset_SW_FeatureRole : Writing data failed ", ex.Message)
                End Try
                Return False
            End If
            ' Returns False when neither database type is selected.
            Return False
        Catch ex As Exception
            ' The outer catch raises the event only in debug mode, then reports failure.
            If DebugDBClass = True Then RaiseEvent LogDBError("Add_Asset_SW_FeatureRole ", ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes the feature-role rows for one device and role name. True means the delete ran, not
    ''' that a row existed.
    ''' </summary>
    Public Function Delete_Asset_SW_FeatureRole(ByVal DeviceID As String, ByVal RoleName As String) As Boolean
        Try
            ' Both keys are required. Without these guards, an empty RoleName could match rows
            ' that Add_Asset_SW_FeatureRole stored with an empty name.
            If String.IsNullOrEmpty(DeviceID) = True Then Return False
            If String.IsNullOrEmpty(RoleName) = True Then Return False
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' Every row with this DeviceID and RoleName is removed. Duplicate rows for the
                ' pair are all deleted together.
                Dim sqlstring As String = "Delete from Asset_SW_FeatureRole where DeviceID = @DeviceID and RoleName = @RoleName"
                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New SqlCommand(sqlstring, connection)
                            command.Parameters.AddWithValue("@DeviceID", DeviceID)
                            command.Parameters.AddWithValue("@RoleName", RoleName)
                            ' The affected row count is ignored, so deleting a role the device
                            ' never had still returns True.
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' On SQL Server the failure is always raised as an event before False is
                    ' returned.
                    RaiseEvent LogDBError("Delete_Asset_SW_FeatureRole : Delete data failed ", ex.Message)
                    Return False
                End Try
            End If
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim sqlstring As String = "Delete from Asset_SW_FeatureRole where DeviceID = @DeviceID and RoleName = @RoleName"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using command As New MySqlCommand(sqlstring, connection)
                            command.Parameters.AddWithValue("@DeviceID", DeviceID)
                            command.Parameters.AddWithValue("@RoleName", RoleName)
                            command.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' On MySQL the event is raised only in debug mode, and False is returned in
                    ' either case.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Delete_Asset_SW_FeatureRole", ex.Message)
                    Return False
                End Try
            End If
            ' For a Boolean function, Nothing converts to False, so an unsupported database type
            ' returns False.
            Return Nothing
        Catch ex As Exception
            ' The outer catch returns False without raising any event.
            Return False
        End Try
    End Function
#End Region


End Class
