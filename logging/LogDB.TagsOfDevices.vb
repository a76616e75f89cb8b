' Reads and writes the links between tags and devices, and reads the tags linked to one network
' interface of a device, in either a SQL Server or a MySQL database chosen by the configured
' database type. Every method has the same shape per provider: open a fresh connection from
' mConnectionsString, run one command, then map the rows into TagData items, device id strings or
' an ActionResult. Nothing is kept between calls; the shared state read is the connection string,
' the database-type setting and the DebugDBClass flag. Errors are raised through the LogDBError
' event and become Nothing for list methods or a False ActionResult for the others.
Imports PelbeVel
Imports System.Data.SqlClient
Imports System.Data
Imports System.Security
Imports System.Collections.Generic
Imports MySql.Data.MySqlClient

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Returns the tags linked to one network interface of a device, joining tags to
    ''' Tags_NetworkInterfaces. An empty list means the query ran and found no links. Nothing means
    ''' a read failed or the database type matched neither branch.
    ''' </summary>
    Public Function Tags_Get_All_Tags_Assigned_ToNetworkInterface(DeviceID As String, NetworkInterfaceID As Integer) As List(Of TagData)
        Dim Response As New List(Of TagData)
        Dim SqlCmd As String
        Dim ds As New DataSet

        ' A missing DeviceID gives an empty list, not Nothing, so callers cannot tell it apart
        ' from a device with no tags.
        If String.IsNullOrEmpty(DeviceID) Then Return Response

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' DeviceID is bound as a parameter, but NetworkInterfaceID is written into the
                ' text as a number and compared with the NodeId column. For example, 3 yields
                ' "...NodeId = 3".
                SqlCmd = "select tags.tagid, tags.tagname, tags.tagdescription from tags inner join Tags_NetworkInterfaces on tags.TagID = tags_networkinterfaces.TagID" &
                        " where Tags_NetworkInterfaces.DeviceID = @DeviceID and Tags_NetworkInterfaces.NodeId = " & NetworkInterfaceID
                Try
                    Using SQLcon As New SqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New SqlCommand(SqlCmd, SQLcon)
                            ' AddWithValue lets the provider infer the parameter type from the
                            ' .NET String.
                            SQLcmd1.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = SQLcmd1
                                da.Fill(ds)
                                If Not IsNothing(ds.Tables(0)) Then
                                    For Each row As DataRow In ds.Tables(0).Rows
                                        If Not IsNothing(row) Then
                                            Dim td As New TagData
                                            ' Columns are read by position, so the select list
                                            ' order (tagid, tagname, tagdescription) must stay as
                                            ' written. A DBNull TagID also turns into an empty
                                            ' string through ToString.
                                            td.TagID = row.Item(0).ToString
                                            ' Null names and descriptions become empty strings, so
                                            ' TagData never carries DBNull to the caller.
                                            If Not IsDBNull(row.Item(1)) Then td.TagName = row.Item(1).ToString Else td.TagName = ""
                                            If Not IsDBNull(row.Item(2)) Then td.TagDescription = row.Item(2).ToString Else td.TagDescription = ""
                                            Response.Add(td)
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    ' The Using blocks have already closed the connection by this point. The
                    ' Finally below runs after this Return and only clears the local DataSet.
                    Return Response
                Catch ex As Exception
                    ' On SQL Server a failure is always reported, with the full exception text
                    ' including the stack trace.
                    RaiseEvent LogDBError("Tags_Get_All_Tags_Assigned_ToNetworkInterface : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ds = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                SqlCmd = "select tags.tagid, tags.tagname, tags.tagdescription from tags inner join Tags_NetworkInterfaces on tags.TagID = tags_networkinterfaces.TagID" &
                        " where Tags_NetworkInterfaces.DeviceID = @DeviceID and Tags_NetworkInterfaces.NodeId = " & NetworkInterfaceID

                Try
                    Using SQLcon As New MySqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New MySqlCommand(SqlCmd, SQLcon)
                            SQLcmd1.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = SQLcmd1
                                da.Fill(ds)
                                If Not IsNothing(ds.Tables(0)) Then
                                    For Each row As DataRow In ds.Tables(0).Rows
                                        If Not IsNothing(row) Then
                                            Dim td As New TagData
                                            td.TagID = row.Item(0).ToString
                                            If Not IsDBNull(row.Item(1)) Then td.TagName = row.Item(1).ToString Else td.TagName = ""
                                            If Not IsDBNull(row.Item(2)) Then td.TagDescription = row.Item(2).ToString Else td.TagDescription = ""
                                            Response.Add(td)
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return Response
                Catch ex As Exception
                    ' On MySQL the error event fires only when DebugDBClass is True, and it
                    ' carries just the message. Without the flag, a failure is a silent Nothing.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Tags_Get_All_Tags_Assigned_ToNetworkInterface", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            ' Any exception outside the per-provider blocks is swallowed without raising
            ' LogDBError.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row linking a tag to a device in Tags_DeviceId. Both ids are required, and the
    ''' Status/StatusText pair reports the outcome instead of an exception.
    ''' </summary>
    Public Function Tags_Assign_Tag_ToDevice(TagId As String, DeviceId As String) As ActionResult
        Dim SqlCmd As String
        Dim Response As New ActionResult

        Try
            If String.IsNullOrEmpty(TagId) Then
                Response.Status = False
                Response.StatusText = "No TagId supplied"
                Return Response
            End If

            If String.IsNullOrEmpty(DeviceId) Then
                Response.Status = False
                Response.StatusText = "No DeviceId supplied"
                Return Response
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The insert checks nothing first. Whether a second call with the same pair adds a
                ' duplicate row or fails depends on the table's constraints.
                ' Tags_CheckIf_TagIsAssigned_ToDevice can be called beforehand to avoid that.
                SqlCmd = "INSERT INTO Tags_DeviceId (TagId, DeviceId) VALUES (@TagId, @DeviceId)"
                Try
                    Using SQLcon As New SqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New SqlCommand
                            SQLcmd1.Connection = SQLcon
                            SQLcmd1.CommandText = SqlCmd
                            SQLcmd1.Parameters.AddWithValue("@TagId", TagId)
                            SQLcmd1.Parameters.AddWithValue("@DeviceId", DeviceId)
                            ' The affected-row count is ignored; reaching the next line without an
                            ' exception is what counts as success.
                            SQLcmd1.ExecuteNonQuery()
                        End Using
                    End Using
                    Response.Status = True
                    Response.StatusText = "Tags_Assign_Tag_ToDevice Success"
                    Return Response
                Catch ex As Exception
                    ' Unlike the read methods, both providers raise LogDBError here without
                    ' checking DebugDBClass.
                    RaiseEvent LogDBError("Tags_Assign_Tag_ToDevice : Writing Data failed ", ex.Message)
                    Response.Status = False
                    ' The message is appended to the prefix, so callers see the database's own
                    ' error text.
                    Response.StatusText = "Tags_Assign_Tag_ToDevice : Writing Data failed " & ex.Message.ToString
                    Return Response
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                SqlCmd = "INSERT INTO Tags_DeviceId (TagId, DeviceId) VALUES (@TagId, @DeviceId)"
                Try
                    Using SQLcon As New MySqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New MySqlCommand
                            SQLcmd1.Connection = SQLcon
                            SQLcmd1.CommandText = SqlCmd
                            SQLcmd1.Parameters.AddWithValue("@TagId", TagId)
                            SQLcmd1.Parameters.AddWithValue("@DeviceId", DeviceId)
                            SQLcmd1.ExecuteNonQuery()
                        End Using
                    End Using
                    Response.Status = True
                    Response.StatusText = "Tags_Assign_Tag_ToDevice Success"
                    Return Response
                Catch ex As Exception
                    RaiseEvent LogDBError("Tags_Assign_Tag_ToDevice : Writing Data failed ", ex.Message)
                    Response.Status = False
                    Response.StatusText = "Tags_Assign_Tag_ToDevice : Writing Data failed " & ex.Message.ToString
                    Return Response
                End Try
            End If

        Catch ex As Exception
            ' Catches failures outside the provider blocks, such as a missing DatabaseType. It
            ' reports only when DebugDBClass is set, and StatusText then holds the bare exception
            ' message.
            If DebugDBClass = True Then RaiseEvent LogDBError("Tags_Assign_Tag_ToDevice ", ex.Message)
            Response.Status = False
            Response.StatusText = ex.Message.ToString
            Return Response
        End Try
    End Function

    ''' <summary>
    ''' Removes the link between a tag and a device from Tags_DeviceId. A blank TagId or DeviceId
    ''' returns Status False before any connection is opened.
    ''' </summary>
    Public Function Tags_UnAssign_Tag_FromDevice(TagId As String, DeviceId As String) As ActionResult
        Dim Response As New ActionResult
        Dim SqlCmd As String
        Try
            If String.IsNullOrEmpty(TagId) Then
                Response.Status = False
                Response.StatusText = "No TagId supplied"
                Return Response
            End If

            If String.IsNullOrEmpty(DeviceId) Then
                Response.Status = False
                Response.StatusText = "No DeviceId supplied"
                Return Response
            End If

            ' This method branches on SelectedDatabaseType, while the other methods here read
            ' mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' Every row matching the pair is deleted, so duplicate links go in one call.
                ' Deleting a pair that does not exist affects zero rows and still reports success.
                SqlCmd = "Delete from Tags_DeviceId where DeviceID = @DeviceId and TagId = @TagId"

                Try
                    Using SQLcon As New SqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New SqlCommand(SqlCmd, SQLcon)
                            SQLcmd1.Parameters.AddWithValue("@DeviceId", DeviceId)
                            SQLcmd1.Parameters.AddWithValue("@TagId", TagId)
                            SQLcmd1.ExecuteNonQuery()
                        End Using
                    End Using
                    Response.Status = True
                    ' On success StatusText is the literal "TRUE", the same text the check method
                    ' uses for a positive answer.
                    Response.StatusText = "TRUE"
                    Return Response
                Catch ex As Exception
                    RaiseEvent LogDBError("Tags_UnAssign_Tag_FromDevice : Delete data failed ", ex.Message)
                    Response.Status = False
                    ' The exception message follows the method name directly with no separator.
                    ' For example, "Timeout expired" becomes "Tags_UnAssign_Tag_FromDeviceTimeout
                    ' expired".
                    Response.StatusText = "Tags_UnAssign_Tag_FromDevice" & ex.Message
                    Return Response
                End Try
            End If
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                SqlCmd = "Delete from Tags_DeviceId where DeviceID = @DeviceId and TagId = @TagId"
                Try
                    Using SQLcon As New MySqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New MySqlCommand(SqlCmd, SQLcon)
                            SQLcmd1.Parameters.AddWithValue("@DeviceId", DeviceId)
                            SQLcmd1.Parameters.AddWithValue("@TagId", TagId)
                            SQLcmd1.ExecuteNonQuery()
                        End Using
                    End Using
                    Response.Status = True
                    Response.StatusText = "TRUE"
                    Return Response
                Catch ex As Exception
                    ' The MySQL branch reports only with DebugDBClass set, but it still returns
                    ' Status False with the message in either case.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Tags_UnAssign_Tag_FromDevice", ex.Message)
                    Response.Status = False
                    Response.StatusText = "Tags_UnAssign_Tag_FromDevice" & ex.Message
                    Return Response
                End Try

            End If
        Catch ex As Exception
            ' Reached for errors outside the provider blocks. The event is not raised here.
            Response.Status = False
            Response.StatusText = "Error in Tags_UnAssign_Tag_FromDevice " & ex.Message
            Return Response
        End Try
    End Function

    ''' <summary>
    ''' Answers whether a tag is linked to a device. Status says whether the check could run; the
    ''' answer itself is in StatusText as "TRUE" or "FALSE". Callers must read StatusText, because a
    ''' missing link also returns Status True.
    ''' </summary>
    Public Function Tags_CheckIf_TagIsAssigned_ToDevice(TagId As String, DeviceId As String) As ActionResult
        Dim Response As New ActionResult
        Dim SqlCmd As String
        Dim ds As New DataSet
        Try
            ' Missing ids give Status False, so they are reported as a failed check rather than as
            ' "FALSE".
            If String.IsNullOrEmpty(TagId) Then
                Response.Status = False
                Response.StatusText = "No TagId Supplied"
                Return Response
            End If
            If String.IsNullOrEmpty(DeviceId) Then
                Response.Status = False
                Response.StatusText = "No DeviceId Supplied"
                Return Response
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Only TagID is selected, because only the row count matters.
                SqlCmd = "Select TagID from Tags_DeviceID where TagId = @TagId and DeviceID = @DeviceId"
                Try
                    Using SQLcon As New SqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New SqlCommand(SqlCmd, SQLcon)
                            SQLcmd1.Parameters.AddWithValue("@TagId", TagId)
                            SQLcmd1.Parameters.AddWithValue("@DeviceId", DeviceId)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = SQLcmd1
                                da.Fill(ds)
                                If Not IsNothing(ds) Then
                                    ' One or more matching rows count as assigned, including
                                    ' duplicate links. Zero rows give "FALSE".
                                    If ds.Tables(0).Rows.Count >= 1 Then
                                        ' Status is True on both outcomes; only StatusText tells
                                        ' "assigned" from "not assigned".
                                        Response.Status = True
                                        Response.StatusText = "TRUE"
                                        Return Response
                                    Else
                                        Response.Status = True
                                        Response.StatusText = "FALSE"
                                        Return Response
                                    End If
                                Else
                                    Response.Status = True
                                    Response.StatusText = "FALSE"
                                    Return Response
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' On SQL Server a read failure is always reported with the full exception
                    ' text, and StatusText receives only the short message.
                    RaiseEvent LogDBError("Tags_CheckIf_TagIsAssigned_ToDevice : reading data failed ", ex.ToString)
                    Response.Status = False
                    Response.StatusText = ex.Message.ToString
                    Return Response
                Finally
                    ' Runs after any of the Returns above and only drops the local DataSet
                    ' reference. The ActionResult already chosen is unaffected.
                    ds = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                SqlCmd = "Select TagID from Tags_DeviceID where TagId = @TagId and DeviceID = @DeviceId"
                Try
                    Using SQLcon As New MySqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New MySqlCommand(SqlCmd, SQLcon)
                            SQLcmd1.Parameters.AddWithValue("@TagId", TagId)
                            SQLcmd1.Parameters.AddWithValue("@DeviceId", DeviceId)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = SQLcmd1
                                da.Fill(ds)
                                If Not IsNothing(ds) Then
                                    If ds.Tables(0).Rows.Count >= 1 Then
                                        Response.Status = True
                                        Response.StatusText = "TRUE"
                                        Return Response
                                    Else
                                        Response.Status = True
                                        Response.StatusText = "FALSE"
                                        Return Response
                                    End If
                                Else
                                    Response.Status = True
                                    Response.StatusText = "FALSE"
                                    Return Response
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' On MySQL the event depends on DebugDBClass, but Status False and the message
                    ' are returned either way.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Tags_CheckIf_TagIsAssigned_ToDevice", ex.Message)
                    Response.Status = False
                    Response.StatusText = ex.Message.ToString
                    Return Response
                Finally
                    ds = Nothing
                End Try
            End If
            ' Returned when the database type matches neither provider, so callers that read
            ' Status directly need a Nothing check.
            Return Nothing
        Catch ex As Exception
            ' Covers exceptions raised outside the provider blocks, with the method name prefixed
            ' to the message.
            Response.Status = False
            Response.StatusText = "Failed in Tags_CheckIf_TagIsAssigned_ToDevice " & ex.Message.ToString
            Return Response
        End Try
    End Function

    ''' <summary>
    ''' Lists the ids of devices linked to a tag, read from the devices table. A device id is
    ''' returned only when a row for it exists in devices, not just in Tags_DeviceID.
    ''' </summary>
    Public Function Tags_Get_Assigned_DeviceID_ByTagId(TagID As String) As List(Of String)
        Dim Response As New List(Of String)
        Dim SqlCmd As String
        Dim ds As New DataSet
        Dim TagList As New List(Of TagData)

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The comma join with devices is filtered by the WHERE clause, which makes it an
                ' inner join on deviceID. A device appears once per matching Tags_DeviceID row, so
                ' duplicate links repeat its id.
                SqlCmd = "select devices.deviceid from devices, Tags_DeviceID inner join tags on tags.TagID = Tags_DeviceID.TagID  where tags.TagId = @TagID and Tags_DeviceID.DeviceID = devices.deviceID"
                Try
                    Using SQLcon As New SqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New SqlCommand(SqlCmd, SQLcon)
                            ' A Nothing TagID is sent as an empty string instead of a null
                            ' parameter. No empty check comes first, so an empty id is queried
                            ' like any other.
                            SQLcmd1.Parameters.AddWithValue("@TagID", If(TagID, ""))
                            Using da As New SqlDataAdapter
                                da.SelectCommand = SQLcmd1
                                da.Fill(ds)
                                ' Only the first column is read, and null ids are skipped, so the
                                ' list length can be less than the row count.
                                If Not IsNothing(ds.Tables(0)) Then
                                    For Each row As DataRow In ds.Tables(0).Rows
                                        If Not IsNothing(row) Then
                                            If Not IsDBNull(row.Item(0)) Then
                                                Response.Add(row.Item(0).ToString)
                                            End If
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    ' An empty list means the tag has no linked devices. Nothing from the Catch
                    ' below means the read failed.
                    Return Response
                Catch ex As Exception
                    ' The SQL Server branch always reports, with the full exception text.
                    RaiseEvent LogDBError("Tags_Get_Assigned_DeviceID_ByTagId : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ds = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                SqlCmd = "select devices.deviceid from devices, Tags_DeviceID inner join tags on tags.TagID = Tags_DeviceID.TagID  where tags.TagId = @TagID and Tags_DeviceID.DeviceID = devices.deviceID"
                Try
                    Using SQLcon As New MySqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New MySqlCommand(SqlCmd, SQLcon)
                            SQLcmd1.Parameters.AddWithValue("@TagID", If(TagID, ""))
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = SQLcmd1
                                da.Fill(ds)
                                If Not IsNothing(ds.Tables(0)) Then
                                    For Each row As DataRow In ds.Tables(0).Rows
                                        If Not IsNothing(row) Then
                                            If Not IsDBNull(row.Item(0)) Then
                                                Response.Add(row.Item(0).ToString)
                                            End If
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return Response
                Catch ex As Exception
                    ' The MySQL branch raises the event only in debug mode and then returns
                    ' Nothing.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Tags_Get_Assigned_DeviceID_ByTagId", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Returned when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the device ids linked to any tag whose name contains the given text. It reads
    ''' Tags_DeviceID directly, so unlike the lookup by TagId it also returns ids that have no row
    ''' in devices.
    ''' </summary>
    Public Function Tags_Get_Assigned_DeviceID_ByTagNameLike(TagName As String) As List(Of String)
        Dim Response As New List(Of String)
        Dim SqlCmd As String
        Dim ds As New DataSet
        Dim TagList As New List(Of TagData)

        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' No DISTINCT is used. A device linked to two matching tags, such as "Pump1" and
                ' "Pump2" for the text "Pump", appears twice.
                SqlCmd = "select Tags_DeviceID.DeviceID from Tags_DeviceID inner join Tags on tags.TagID = Tags_DeviceID.TagID where tags.TagName like @TagName"
                Try
                    Using SQLcon As New SqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New SqlCommand(SqlCmd, SQLcon)
                            ' The text is wrapped in % for a contains match. % or _ inside TagName
                            ' also act as wildcards. A Nothing TagName concatenates as empty,
                            ' giving "%%", which matches every non-null tag name.
                            SQLcmd1.Parameters.AddWithValue("@TagName", "%" & TagName & "%")
                            Using da As New SqlDataAdapter
                                da.SelectCommand = SQLcmd1
                                da.Fill(ds)
                                If Not IsNothing(ds.Tables(0)) Then
                                    For Each row As DataRow In ds.Tables(0).Rows
                                        If Not IsNothing(row) Then
                                            If Not IsDBNull(row.Item(0)) Then
                                                ' Null device ids are skipped; every other value is
                                                ' converted with ToString.
                                                Response.Add(row.Item(0).ToString)
                                            End If
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return Response
                Catch ex As Exception
                    ' The SQL Server branch always reports the failure and returns Nothing, as the
                    ' other list methods do.
                    RaiseEvent LogDBError("Tags_Get_Assigned_DeviceID_ByTagNameLike : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ds = Nothing
                End Try
            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then
                SqlCmd = "select Tags_DeviceID.DeviceID from Tags_DeviceID inner join Tags on tags.TagID = Tags_DeviceID.TagID where tags.TagName like @TagName"
                Try
                    Using SQLcon As New MySqlConnection(mConnectionsString)
                        SQLcon.Open()
                        Using SQLcmd1 As New MySqlCommand(SqlCmd, SQLcon)
                            SQLcmd1.Parameters.AddWithValue("@TagName", "%" & TagName & "%")
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = SQLcmd1
                                da.Fill(ds)
                                If Not IsNothing(ds.Tables(0)) Then
                                    For Each row As DataRow In ds.Tables(0).Rows
                                        If Not IsNothing(row) Then
                                            If Not IsDBNull(row.Item(0)) Then
                                                Response.Add(row.Item(0).ToString)
                                            End If
                                        End If
                                    Next
                                End If
                            End Using
                        End Using
                    End Using
                    Return Response
                Catch ex As Exception
                    ' Reported only with DebugDBClass set; otherwise a MySQL failure is seen only
                    ' as a Nothing result.
                    If DebugDBClass = True Then RaiseEvent LogDBError("Tags_Get_Assigned_DeviceID_ByTagNameLike", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Reached when neither provider branch applies. The outer Catch below also returns
            ' Nothing without raising any event.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
