' Reads and writes service-contract records and the links between contracts and devices, on either
' SQL Server or MySQL. Each method checks the database-type setting and runs a parameterised
' statement through the matching ADO.NET provider. Every call opens a fresh connection from
' mConnectionsString and disposes it through Using blocks. Reads fill a DataSet and map its
' columns by position onto PelbeVel objects, turning DBNull into empty strings or Nothing. Writes
' return an ActionResult whose Status and StatusText carry the outcome instead of throwing, and
' failures are also reported through the LogDBError event.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports PelbeVel
Imports mdInterface

Partial Public Class LogDB
    Implements LogDbClass

#Region "Members"

#End Region

    ''' <summary>
    ''' Returns one contract as an Asset_ServiceContract. It returns Nothing when the ID is null or
    ''' empty, when no row matches, when the database type is neither MSSQL nor MYSQL, or when any
    ''' exception occurs. Callers therefore cannot tell "not found" from "failed" by the return
    ''' value; only the LogDBError event shows a failure, and in the MySQL branch only when
    ''' DebugDBClass is set.
    ''' </summary>
    Function Get_Asset_ServiceContractByID(ServiceContractID As String) As PelbeVel.Asset_ServiceContract Implements LogDbClass.Get_Asset_ServiceContractByID
        Dim SQLStr As String
        Dim data As New DataSet
        Try
            ' Returns before any connection is opened, so a blank ID never reaches the database
            ' and raises no event.
            If String.IsNullOrEmpty(ServiceContractID) Then
                Return Nothing
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The order of the columns in this SELECT is a contract with the mapping below,
                ' which reads them by index 0 to 11. Adding or reordering a column here means
                ' renumbering every C_row(n) in this branch.
                SQLStr = "Select ID, Number, Name, Description, StartDate, EndDate, Type, Status, CreatedBy, RenewDate, RenewedBy, VendorID from Asset_ServiceContract where ID = @ID"
                Try
                    Using SQLConn As New SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New SqlCommand(SQLStr, SQLConn)
                            ' The ID is bound as a string parameter rather than concatenated into
                            ' the SQL text.
                            SQLCmd.Parameters.AddWithValue("@ID", ServiceContractID)
                            Using SQLDA As New SqlDataAdapter()
                                SQLDA.SelectCommand = SQLCmd
                                ' Fill adds a table for the result set even when it has no rows,
                                ' so an unmatched ID reaches the row-count check below rather than
                                ' failing on Tables(0).
                                SQLDA.Fill(data)
                                If Not IsNothing(data.Tables(0)) Then
                                    ' Exactly one row is required here, so zero matches and two or
                                    ' more matches both give Nothing. The MySQL branch below
                                    ' accepts any positive count and takes the first row.
                                    If data.Tables(0).Rows.Count = 1 Then
                                        Dim C_row = data.Tables(0).Rows(0)
                                        If IsNothing(C_row) Then
                                            Return Nothing
                                        End If

                                        Dim aAsset_ServiceContract As New PelbeVel.Asset_ServiceContract
                                        ' The ID column is not checked for DBNull; DBNull.ToString
                                        ' yields an empty string, so a null ID would come back as
                                        ' "".
                                        aAsset_ServiceContract.ServiceContractID = C_row(0).ToString
                                        ' Text columns become an empty string when the database
                                        ' holds NULL, so callers of these string properties never
                                        ' see Nothing from this method.
                                        If Not IsDBNull(C_row(1)) Then aAsset_ServiceContract.Number = C_row(1).ToString Else aAsset_ServiceContract.Number = ""
                                        If Not IsDBNull(C_row(2)) Then aAsset_ServiceContract.Name = C_row(2).ToString Else aAsset_ServiceContract.Name = ""
                                        If Not IsDBNull(C_row(3)) Then aAsset_ServiceContract.Description = C_row(3).ToString Else aAsset_ServiceContract.Description = ""
                                        ' Date columns are assigned as the raw column object
                                        ' rather than through ToString, relying on VB's implicit
                                        ' conversion to the property's type. A NULL becomes
                                        ' Nothing, which leaves the property at its type's default
                                        ' value.
                                        If Not IsDBNull(C_row(4)) Then aAsset_ServiceContract.StartDate = C_row(4) Else aAsset_ServiceContract.StartDate = Nothing
                                        If Not IsDBNull(C_row(5)) Then aAsset_ServiceContract.EndDate = C_row(5) Else aAsset_ServiceContract.EndDate = Nothing
                                        If Not IsDBNull(C_row(6)) Then aAsset_ServiceContract.Type = C_row(6).ToString Else aAsset_ServiceContract.Type = ""
                                        ' Status is likewise copied as the raw object, so its
                                        ' conversion depends on the property type and the column's
                                        ' stored type.
                                        If Not IsDBNull(C_row(7)) Then aAsset_ServiceContract.Status = C_row(7) Else aAsset_ServiceContract.Status = Nothing
                                        If Not IsDBNull(C_row(8)) Then aAsset_ServiceContract.CreatedBy = C_row(8).ToString Else aAsset_ServiceContract.CreatedBy = ""
                                        If Not IsDBNull(C_row(9)) Then aAsset_ServiceContract.RenewDate = C_row(9) Else aAsset_ServiceContract.RenewDate = Nothing
                                        If Not IsDBNull(C_row(10)) Then aAsset_ServiceContract.RenewedBy = C_row(10).ToString Else aAsset_ServiceContract.RenewedBy = ""
                                        If Not IsDBNull(C_row(11)) Then aAsset_ServiceContract.VendorID = C_row(11).ToString Else aAsset_ServiceContract.VendorID = ""

                                        Return aAsset_ServiceContract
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
                    ' SQL Server failures always raise LogDBError with ex.ToString, which includes
                    ' the stack trace. The MySQL branch passes only ex.Message and only when
                    ' DebugDBClass is true.
                    RaiseEvent LogDBError("Get_Asset_ServiceContractByID : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' The Finally block runs on every exit, including the Returns inside the Using
                    ' blocks, so the DataSet reference is always cleared.
                    data = Nothing
                End Try
            End If

            ' Same query and column order as the SQL Server branch; the MySQL provider accepts the
            ' same @-prefixed parameter names.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                SQLStr = "Select ID, Number, Name, Description, StartDate, EndDate, Type, Status, CreatedBy, RenewDate, RenewedBy, VendorID from Asset_ServiceContract where ID = @ID"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New MySqlCommand(SQLStr, SQLConn)
                            SQLCmd.Parameters.AddWithValue("@ID", ServiceContractID)
                            Using SQLDA As New MySqlDataAdapter()
                                SQLDA.SelectCommand = SQLCmd
                                SQLDA.Fill(data)
                                If Not IsNothing(data.Tables(0)) Then
                                    ' Unlike the SQL Server branch, any positive count is
                                    ' accepted. For example, if two rows share the ID, Rows(0),
                                    ' the first row the server returned, is mapped and the second
                                    ' is ignored.
                                    If data.Tables(0).Rows.Count > 0 Then
                                        Dim C_row = data.Tables(0).Rows(0)
                                        If IsNothing(C_row) Then
                                            Return Nothing
                                        End If

                                        Dim aAsset_ServiceContract As New PelbeVel.Asset_ServiceContract
                                        aAsset_ServiceContract.ServiceContractID = C_row(0).ToString
                                        If Not IsDBNull(C_row(1)) Then aAsset_ServiceContract.Number = C_row(1).ToString Else aAsset_ServiceContract.Number = ""
                                        If Not IsDBNull(C_row(2)) Then aAsset_ServiceContract.Name = C_row(2).ToString Else aAsset_ServiceContract.Name = ""
                                        If Not IsDBNull(C_row(3)) Then aAsset_ServiceContract.Description = C_row(3).ToString Else aAsset_ServiceContract.Description = ""
                                        If Not IsDBNull(C_row(4)) Then aAsset_ServiceContract.StartDate = C_row(4) Else aAsset_ServiceContract.StartDate = Nothing
                                        If Not IsDBNull(C_row(5)) Then aAsset_ServiceContract.EndDate = C_row(5) Else aAsset_ServiceContract.EndDate = Nothing
                                        If Not IsDBNull(C_row(6)) Then aAsset_ServiceContract.Type = C_row(6).ToString Else aAsset_ServiceContract.Type = ""
                                        If Not IsDBNull(C_row(7)) Then aAsset_ServiceContract.Status = C_row(7) Else aAsset_ServiceContract.Status = Nothing
                                        If Not IsDBNull(C_row(8)) Then aAsset_ServiceContract.CreatedBy = C_row(8).ToString Else aAsset_ServiceContract.CreatedBy = ""
                                        If Not IsDBNull(C_row(9)) Then aAsset_ServiceContract.RenewDate = C_row(9) Else aAsset_ServiceContract.RenewDate = Nothing
                                        If Not IsDBNull(C_row(10)) Then aAsset_ServiceContract.RenewedBy = C_row(10).ToString Else aAsset_ServiceContract.RenewedBy = ""
                                        If Not IsDBNull(C_row(11)) Then aAsset_ServiceContract.VendorID = C_row(11).ToString Else aAsset_ServiceContract.VendorID = ""

                                        Return aAsset_ServiceContract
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
                    ' The error event here depends on DebugDBClass, so with debugging off a MySQL
                    ' read failure is silent and looks exactly like "not found".
                    If DebugDBClass Then RaiseEvent LogDBError("Get_Asset_ServiceContractByID", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Reached when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            ' This outer catch swallows the exception without raising LogDBError.
            Return Nothing
        End Try
    End Function

    'ServiceContract Devices entries
    Function Add_Asset_ServiceContract_Device_To_ServiceContract(ByVal Asset As PelbeVel.Asset_ServiceContract_Device) As ActionResult Implements LogDbClass.Add_Asset_ServiceContract_Device_To_ServiceContract
        ' Inserts one contract-device link row and reports the outcome in R_Asset. A Nothing
        ' argument gives Status False without touching the database.
        Dim SQLStr As String
        Dim R_Asset As New ActionResult

        Try
            If IsNothing(Asset) Then
                R_Asset.StatusText = "Add_Asset_ServiceContract_Device_To_ServiceContract IsNothing"
                R_Asset.Status = False
                Return R_Asset
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                SQLStr = "INSERT INTO Asset_ServiceContract_Device " &
                                    "(ServiceContractID, deviceID, SerialNumber) " &
                                    "VALUES (@ServiceContractID, @deviceID, @SerialNumber)"
                Try
                    Using SQLConn As New SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New SqlCommand
                            SQLCmd.Connection = SQLConn
                            SQLCmd.CommandText = SQLStr
                            ' If(x, "") replaces a Nothing property with an empty string, so a
                            ' missing contract ID, device ID or serial is stored as "" rather than
                            ' NULL. The device-list query relies on this when it is given a
                            ' Nothing contract ID.
                            SQLCmd.Parameters.AddWithValue("@ServiceContractID", If(Asset.ServiceContractID, ""))
                            SQLCmd.Parameters.AddWithValue("@deviceID", If(Asset.deviceID, ""))
                            SQLCmd.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, ""))
                            ' The affected-row count is not checked, so success is reported
                            ' whenever no exception is thrown. A duplicate link is accepted unless
                            ' a table constraint rejects it, in which case the catch returns
                            ' Status False.
                            SQLCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    ' VB's & operator treats a Nothing SerialNumber as an empty string, so
                    ' building this message cannot throw even when the property was never set.
                    R_Asset.StatusText = "Added Device with SerialNumber " & Asset.SerialNumber & " to ServiceContract"
                    R_Asset.Status = True
                    Return R_Asset
                Catch ex As Exception
                    ' In this catch the event carries only ex.Message, and the same text is copied
                    ' into StatusText so the caller sees the provider's reason.
                    RaiseEvent LogDBError("Add_Asset_ServiceContract_Device_To_ServiceContract : Writing Data failed ", ex.Message)
                    R_Asset.StatusText = "Add_Asset_ServiceContract_Device_To_ServiceContract : Writing Data failed " & ex.Message
                    R_Asset.Status = False
                    Return R_Asset
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                SQLStr = "INSERT INTO Asset_ServiceContract_Device " &
                                    "(ServiceContractID, deviceID, SerialNumber) " &
                                    "VALUES (@ServiceContractID, @deviceID, @SerialNumber)"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New MySqlCommand
                            SQLCmd.Connection = SQLConn
                            SQLCmd.CommandText = SQLStr
                            SQLCmd.Parameters.AddWithValue("@ServiceContractID", If(Asset.ServiceContractID, ""))
                            SQLCmd.Parameters.AddWithValue("@deviceID", If(Asset.deviceID, ""))
                            SQLCmd.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, ""))
                            SQLCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    R_Asset.StatusText = "Added Device with SerialNumber " & Asset.SerialNumber & " to ServiceContract"
                    R_Asset.Status = True
                    Return R_Asset
                Catch ex As Exception
                    ' Unlike the MySQL read methods, this catch raises LogDBError whether or not
                    ' DebugDBClass is set.
                    RaiseEvent LogDBError("Add_Asset_ServiceContract_Device_To_ServiceContract : Writing data failed ", ex.Message)
                    R_Asset.StatusText = "Add_Asset_ServiceContract_Device_To_ServiceContract : Writing Data failed " & ex.Message
                    R_Asset.Status = False
                    Return R_Asset
                End Try
            End If
        Catch ex As Exception
            ' The outer catch handles anything thrown outside the inner Try blocks, and it raises
            ' the event only when DebugDBClass is true.
            If DebugDBClass Then RaiseEvent LogDBError("Add_Asset_ServiceContract_Device_To_ServiceContract ", ex.Message)
            R_Asset.StatusText = "Add_Asset_ServiceContract_Device_To_ServiceContract " & ex.Message
            R_Asset.Status = False
            Return R_Asset
        End Try
        ' Reached only when the database type matches neither branch. The caller then gets Nothing
        ' instead of an ActionResult and must check for it before reading Status.
        Return Nothing
    End Function
    ''' <summary>
    ''' Treats SerialNumber as the key and overwrites the contract ID and device ID of every row
    ''' carrying that serial. For example, if serial "X" appears in two contracts, both rows move to
    ''' the new contract and ExecuteNonQuery returns 2, which still counts as success.
    ''' </summary>
    Function Update_Asset_ServiceContract_Device_In_ServiceContract(ByVal Asset As PelbeVel.Asset_ServiceContract_Device) As ActionResult Implements LogDbClass.Update_Asset_ServiceContract_Device_In_ServiceContract
        Dim SQLStr As String
        Dim R_Asset As New ActionResult

        Try
            If IsNothing(Asset) Then
                R_Asset.StatusText = "Update_Asset_ServiceContract_Device_In_ServiceContract IsNothing"
                R_Asset.Status = False
                Return R_Asset
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' WITH (ROWLOCK) is a SQL Server table hint asking for row-level locks during the
                ' update. The MySQL statement below omits it because MySQL does not accept that
                ' syntax.
                SQLStr = "Update Asset_ServiceContract_Device  with (ROWLOCK) set " &
                         "ServiceContractID = @ServiceContractID, " &
                         "deviceID = @deviceID " &
                         "where SerialNumber = @SerialNumber"

                Try
                    Using SQLConn As New SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New SqlCommand
                            SQLCmd.Connection = SQLConn
                            SQLCmd.CommandText = SQLStr
                            ' A Nothing ServiceContractID or deviceID is written as "", which
                            ' clears the stored value rather than leaving it unchanged.
                            SQLCmd.Parameters.AddWithValue("@ServiceContractID", If(Asset.ServiceContractID, ""))
                            SQLCmd.Parameters.AddWithValue("@deviceID", If(Asset.deviceID, ""))
                            SQLCmd.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, ""))
                            ' An update that matches no SerialNumber reports Status False.
                            If SQLCmd.ExecuteNonQuery() = 0 Then
                                R_Asset.StatusText = "No Device with SerialNumber " & Asset.SerialNumber & " found"
                                R_Asset.Status = False
                                Return R_Asset
                            End If
                        End Using
                    End Using
                    ' Success is reported for any positive row count, whether one row or several
                    ' matched the serial.
                    R_Asset.StatusText = "Updated Device with SerialNumber " & Asset.SerialNumber & " to ServiceContract"
                    R_Asset.Status = True
                    Return R_Asset
                Catch ex As Exception
                    ' Both the event and StatusText carry only ex.Message.
                    RaiseEvent LogDBError("Update_Asset_ServiceContract_Device_In_ServiceContract : Writing Data failed ", ex.Message)
                    R_Asset.StatusText = "Update_Asset_ServiceContract_Device_In_ServiceContract : Writing Data failed " & ex.Message
                    R_Asset.Status = False
                    Return R_Asset
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same statement as the SQL Server branch without the locking hint; the zero-row
                ' check below gives the same "not found" result.
                SQLStr = "Update Asset_ServiceContract_Device set " &
                         "ServiceContractID = @ServiceContractID, " &
                         "deviceID = @deviceID " &
                         "where SerialNumber = @SerialNumber"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New MySqlCommand
                            SQLCmd.Connection = SQLConn
                            SQLCmd.CommandText = SQLStr
                            SQLCmd.Parameters.AddWithValue("@ServiceContractID", If(Asset.ServiceContractID, ""))
                            SQLCmd.Parameters.AddWithValue("@deviceID", If(Asset.deviceID, ""))
                            SQLCmd.Parameters.AddWithValue("@SerialNumber", If(Asset.SerialNumber, ""))
                            If SQLCmd.ExecuteNonQuery() = 0 Then
                                R_Asset.StatusText = "No Device with SerialNumber " & Asset.SerialNumber & " found"
                                R_Asset.Status = False
                                Return R_Asset
                            End If
                        End Using
                    End Using
                    R_Asset.StatusText = "Updated Device with SerialNumber " & Asset.SerialNumber & " to ServiceContract"
                    R_Asset.Status = True
                    Return R_Asset
                Catch ex As Exception
                    ' This catch raises LogDBError unconditionally, matching the SQL Server branch
                    ' rather than the debug-gated MySQL reads.
                    RaiseEvent LogDBError("Update_Asset_ServiceContract_Device_In_ServiceContract : Writing data failed ", ex.Message)
                    R_Asset.StatusText = "Update_Asset_ServiceContract_Device_In_ServiceContract : Writing Data failed " & ex.Message
                    R_Asset.Status = False
                    Return R_Asset
                End Try
            End If
        Catch ex As Exception
            ' The outer catch raises the event only when DebugDBClass is true.
            If DebugDBClass Then RaiseEvent LogDBError("Update_Asset_ServiceContract_Device_In_ServiceContract ", ex.Message)
            R_Asset.StatusText = "Update_Asset_ServiceContract_Device_In_ServiceContract " & ex.Message
            R_Asset.Status = False
            Return R_Asset
        End Try
        ' Reached only when the database type matches neither branch, so the caller gets Nothing
        ' rather than an ActionResult.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns every device link for one contract, in the order the server returns them, since the
    ''' query has no ORDER BY. It returns Nothing rather than an empty list when no rows match or on
    ''' any failure, so callers must check for Nothing before iterating.
    ''' </summary>
    Function Get_Asset_ServiceContracts_Devices_ByServiceContractID(ByVal ServiceContractID As String) As List(Of PelbeVel.Asset_ServiceContract_Device) Implements LogDbClass.Get_Asset_ServiceContracts_Devices_ByServiceContractID

        Dim SQLStr As String
        Dim data As New DataSet
        Dim R_Asset As New ActionResult
        ' Accumulates one Asset_ServiceContract_Device per returned row; it is returned only when
        ' at least one row was read.
        Dim list As New List(Of PelbeVel.Asset_ServiceContract_Device)

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                SQLStr = "Select ServiceContractID, DeviceID, SerialNumber from Asset_ServiceContract_Device where ServiceContractID = @ServiceContractID"
                Try
                    Using SQLConn As New SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New SqlCommand(SQLStr, SQLConn)
                            ' A Nothing contract ID is searched as "", which finds exactly the
                            ' rows the Add method stored with a missing contract ID.
                            SQLCmd.Parameters.AddWithValue("@ServiceContractID", If(ServiceContractID, ""))
                            Using SQLDA As New SqlDataAdapter()
                                SQLDA.SelectCommand = SQLCmd
                                SQLDA.Fill(data)
                                If Not IsNothing(data.Tables(0)) Then
                                    ' A contract with three linked devices yields a list of three.
                                    ' A contract with none yields Nothing, not an empty list.
                                    If data.Tables(0).Rows.Count > 0 Then
                                        For Each C_row As DataRow In data.Tables(0).Rows
                                            If Not IsNothing(C_row) Then
                                                Dim aAsset_ServiceContract_Device As New PelbeVel.Asset_ServiceContract_Device

                                                ' The contract ID is read without a DBNull check;
                                                ' DBNull.ToString gives "", so a NULL stored value
                                                ' comes back as an empty string.
                                                aAsset_ServiceContract_Device.ServiceContractID = C_row(0).ToString
                                                If Not IsDBNull(C_row(1)) Then aAsset_ServiceContract_Device.deviceID = C_row(1).ToString Else aAsset_ServiceContract_Device.deviceID = ""
                                                If Not IsDBNull(C_row(2)) Then aAsset_ServiceContract_Device.SerialNumber = C_row(2).ToString Else aAsset_ServiceContract_Device.SerialNumber = ""
                                                list.Add(aAsset_ServiceContract_Device)
                                            End If
                                        Next
                                        Return list
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' SQL Server read failures always raise the event with the full exception
                    ' text.
                    RaiseEvent LogDBError("Get_Asset_ServiceContracts_Devices_ByServiceContractID : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Clears the DataSet reference on every exit path, including the Returns
                    ' inside the Using blocks.
                    data = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same query and column order as the SQL Server branch, so the index-based mapping
                ' below is identical.
                SQLStr = "Select ServiceContractID, DeviceID, SerialNumber from Asset_ServiceContract_Device where ServiceContractID = @ServiceContractID"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New MySqlCommand(SQLStr, SQLConn)
                            SQLCmd.Parameters.AddWithValue("@ServiceContractID", If(ServiceContractID, ""))
                            Using SQLDA As New MySqlDataAdapter()
                                SQLDA.SelectCommand = SQLCmd
                                SQLDA.Fill(data)
                                If Not IsNothing(data.Tables(0)) Then
                                    If data.Tables(0).Rows.Count > 0 Then
                                        For Each C_row As DataRow In data.Tables(0).Rows
                                            If Not IsNothing(C_row) Then
                                                Dim aAsset_ServiceContract_Device As New PelbeVel.Asset_ServiceContract_Device

                                                aAsset_ServiceContract_Device.ServiceContractID = C_row(0).ToString
                                                If Not IsDBNull(C_row(1)) Then aAsset_ServiceContract_Device.deviceID = C_row(1).ToString Else aAsset_ServiceContract_Device.deviceID = ""
                                                If Not IsDBNull(C_row(2)) Then aAsset_ServiceContract_Device.SerialNumber = C_row(2).ToString Else aAsset_ServiceContract_Device.SerialNumber = ""
                                                list.Add(aAsset_ServiceContract_Device)
                                            End If
                                        Next
                                        Return list
                                    Else
                                        Return Nothing
                                    End If
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' With DebugDBClass off, a MySQL read failure raises nothing and returns
                    ' Nothing, the same value as "no devices".
                    If DebugDBClass Then RaiseEvent LogDBError("Get_Asset_ServiceContracts_Devices_ByServiceContractID", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Reached when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            ' Swallows any remaining exception without raising LogDBError.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Removes the link between one device and one contract. The deleted-row count is ignored, so
    ''' unlike the update method this reports Status True even when nothing matched. For example,
    ''' deleting a device that was never in the contract still returns "Deleted Device with DeviceId
    ''' ...".
    ''' </summary>
    Function Delete_Asset_ServiceContract_Device_ByDeviceID(ByVal DeviceID As String, ByVal ServiceContractId As String) As ActionResult Implements LogDbClass.Delete_Asset_ServiceContract_Device_ByDeviceID
        Dim SQLStr As String
        Dim R_Asset As New ActionResult     'returns if failed

        Try

            ' Only DeviceID is validated. A Nothing ServiceContractId passes and is searched as
            ' "", so it removes only links stored with an empty contract ID.
            If String.IsNullOrEmpty(DeviceID) Then
                R_Asset.StatusText = "DeviceID IsNothing"
                R_Asset.Status = False
                Return R_Asset
            End If


            ' Branch selection here reads SelectedDatabaseType, whereas the other methods in this
            ' file read mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' The filter is DeviceID and ServiceContractID, so the device is removed only from
                ' the given contract.
                SQLStr = "Delete from Asset_ServiceContract_Device where DeviceID = @DeviceID and ServiceContractID = @ServiceContractID"
                Try
                    Using SQLConn As New SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New SqlCommand(SQLStr, SQLConn)
                            SQLCmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            SQLCmd.Parameters.AddWithValue("@ServiceContractID", If(ServiceContractId, ""))
                            ' Any number of matching rows, including zero, is deleted without
                            ' checking the count.
                            SQLCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    ' A Nothing ServiceContractId appears as an empty string in this message
                    ' because & treats Nothing as "".
                    R_Asset.StatusText = "Deleted Device with DeviceId " & DeviceID & " from ServiceContract " & ServiceContractId
                    R_Asset.Status = True
                    Return R_Asset
                Catch ex As Exception
                    ' The event names the failure as a delete, while StatusText uses the same
                    ' "Writing Data failed" wording as the insert and update methods.
                    RaiseEvent LogDBError("Delete_Asset_ServiceContract_Device_ByDeviceID : Delete data failed ", ex.Message)
                    R_Asset.StatusText = "Delete_Asset_ServiceContract_Device_ByDeviceID : Writing Data failed " & ex.Message
                    R_Asset.Status = False
                    Return R_Asset
                End Try
            End If

            If SelectedDatabaseType = DatabaseType.MYSQL Then
                SQLStr = "Delete from Asset_ServiceContract_Device where DeviceID = @DeviceID and ServiceContractID = @ServiceContractID"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLCmd As New MySqlCommand(SQLStr, SQLConn)
                            SQLCmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            SQLCmd.Parameters.AddWithValue("@ServiceContractID", If(ServiceContractId, ""))
                            SQLCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    R_Asset.StatusText = "Deleted Device with DeviceId " & DeviceID & " from ServiceContract " & ServiceContractId
                    R_Asset.Status = True
                    Return R_Asset
                Catch ex As Exception
                    ' The MySQL branch raises the event only when DebugDBClass is true.
                    If DebugDBClass Then RaiseEvent LogDBError("Delete_Asset_ServiceContract_Device_ByDeviceID", ex.Message)
                    R_Asset.StatusText = "Delete_Asset_ServiceContract_Device_ByDeviceID : Writing Data failed " & ex.Message
                    R_Asset.Status = False
                    Return R_Asset
                End Try
            End If

            ' Reached only when SelectedDatabaseType matches neither branch, in which case the
            ' caller receives Nothing instead of an ActionResult.
            Return Nothing
        Catch ex As Exception
            ' The outer catch fills StatusText but raises no LogDBError event in any mode.
            R_Asset.StatusText = "Delete_Asset_ServiceContract_Device_ByDeviceID " & ex.Message
            R_Asset.Status = False
            Return R_Asset
        End Try

    End Function
End Class
