' Reads and changes tag assignments for monitors and network interfaces in either a SQL Server or
' a MySQL database, chosen by the class's database-type field. Each method builds the same SQL
' text for both engines and only swaps the SqlClient types for their MySqlClient counterparts.
' Each call opens a fresh connection from mConnectionsString and disposes it through Using blocks.
' Reads fill a DataSet through a data adapter and turn it into lists, while writes and checks
' return an ActionResult whose Status and StatusText carry the outcome. Failures are caught rather
' than thrown and show up as a Nothing result or a False Status, often with the LogDBError event
' raised, which in most MySQL branches happens only when DebugDBClass is set.
Imports System.Data.SqlClient
Imports System.Net
Imports logging.My.Computer
Imports System.Deployment.Application
Imports System.Data
Imports PelbeVel
Imports MySql.Data.MySqlClient

Partial Public Class LogDB : Implements mdInterface.LogDbClass

    'Public parameters

    'Private variables

    ''' <summary>
    ''' Get a list of all tags that are assigned to the monitor
    ''' </summary>
    ''' <param name="MonitorID"></param>
    ''' <returns></returns>
    Public Function Tags_Get_All_Tags_Assigned_ToMonitorID(MonitorID As Integer) As List(Of TagData)

        Dim SqlQuery As String
        Dim ds As New DataSet
        Dim listOfTagdata As New List(Of TagData)

        ' An id of zero or below returns an empty list without touching the database, while a
        ' failed read below returns Nothing, so the two outcomes can be told apart.
        If MonitorID <= 0 Then
            Return listOfTagdata
        Else
            Try

                ' Each engine branch returns from inside its own Try, so at most one of them runs,
                ' and a database type matching neither falls through to the final Return Nothing.
                If mDBDatabaseType = DatabaseType.MSSQL Then

                    ' The join keeps only tags that have a Tags_Monitors row for this monitor; for
                    ' MonitorID 7 the text ends in "where Tags_Monitors.MonitorID = 7".
                    SqlQuery = "select tags.tagid, tags.tagname, tags.tagdescription from tags inner join Tags_Monitors on tags.TagID = tags_Monitors.TagID where Tags_Monitors.MonitorID = " & MonitorID
                    Try

                        Using SQLConn As New SqlConnection(Me.mConnectionsString)
                            SQLConn.Open()
                            Using SQLcmd As New SqlCommand(SqlQuery, SQLConn)
                                Using SQLDa As New SqlDataAdapter
                                    SQLDa.SelectCommand = SQLcmd
                                    ' Fill adds a result table even when no row matches, so a
                                    ' monitor without tags yields an empty list rather than an
                                    ' error.
                                    SQLDa.Fill(ds)
                                    If Not IsNothing(ds.Tables(0)) Then
                                        For Each Row As DataRow In ds.Tables(0).Rows
                                            If Not IsNothing(Row) Then


                                                Dim datarow As New TagData
                                                ' Columns are read by position, so the select list
                                                ' must keep the order tagid, tagname,
                                                ' tagdescription; a DBNull TagID would turn into an
                                                ' empty string through ToString.
                                                datarow.TagID = Row(0).ToString
                                                ' A NULL name or description becomes an empty
                                                ' string, so a row (5, 'core', NULL) gives TagID
                                                ' "5", TagName "core" and TagDescription "".
                                                If Not IsDBNull(Row(1)) Then datarow.TagName = Row(1).ToString Else datarow.TagName = ""
                                                If Not IsDBNull(Row(2)) Then datarow.TagDescription = Row(2).ToString Else datarow.TagDescription = ""

                                                listOfTagdata.Add(datarow)

                                            Else
                                            End If
                                        Next
                                    End If
                                End Using
                            End Using
                        End Using

                        Return listOfTagdata

                    Catch ex As Exception
                        ' In this branch the error is always raised and carries the full exception
                        ' text with its stack trace, whereas the MySQL branch sends only the
                        ' message and only when DebugDBClass is set.
                        RaiseEvent LogDBError("Tags_Get_All_Tags_Assigned_ToMonitor : reading data failed ", ex.ToString)
                        Return Nothing
                    Finally
                        ' Clearing ds here runs after the return value is chosen and does not
                        ' affect the returned list, whose TagData entries hold their own strings.
                        ds = Nothing
                    End Try

                End If
                If mDBDatabaseType = DatabaseType.MYSQL Then

                    ' The query text matches the SQL Server branch exactly, so a change to one
                    ' needs the same change in the other to keep both engines returning the same
                    ' tags.
                    SqlQuery = "select tags.tagid, tags.tagname, tags.tagdescription from tags inner join Tags_Monitors on tags.TagID = tags_Monitors.TagID where Tags_Monitors.MonitorID = " & MonitorID
                    Try

                        Using SQLConn As New MySqlConnection(Me.mConnectionsString)
                            SQLConn.Open()
                            Using SQLcmd As New MySqlCommand(SqlQuery, SQLConn)
                                Using SQLDa As New MySqlDataAdapter
                                    SQLDa.SelectCommand = SQLcmd
                                    SQLDa.Fill(ds)
                                    If Not IsNothing(ds.Tables(0)) Then
                                        For Each Row As DataRow In ds.Tables(0).Rows
                                            If Not IsNothing(Row) Then


                                                Dim datarow As New TagData
                                                datarow.TagID = Row(0).ToString
                                                If Not IsDBNull(Row(1)) Then datarow.TagName = Row(1).ToString Else datarow.TagName = ""
                                                If Not IsDBNull(Row(2)) Then datarow.TagDescription = Row(2).ToString Else datarow.TagDescription = ""

                                                listOfTagdata.Add(datarow)

                                            Else
                                            End If
                                        Next
                                    End If
                                End Using
                            End Using
                        End Using

                        Return listOfTagdata

                    Catch ex As Exception
                        ' With DebugDBClass off, a MySQL read failure produces no event, only the
                        ' Nothing result.
                        If DebugDBClass Then RaiseEvent LogDBError("Tags_Get_All_Tags_Assigned_ToMonitor", ex.Message())
                        Return Nothing
                    End Try

                End If

                ' Reached only when the database type is neither MSSQL nor MYSQL.
                Return Nothing
            Catch ex As Exception
                ' The outer catch returns Nothing without raising LogDBError.
                Return Nothing
            End Try
        End If

    End Function

    ''' <summary>
    ''' Get a list of all assigned monitors where the tag is assigned to
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <returns></returns>
    Public Function Tags_Get_Assigned_Monitors_ByTagId(TagID As String) As List(Of SNMPMonitorConfiguration)
        Try
            ' A Nothing or empty TagID returns Nothing, the same value a thrown exception
            ' produces, so callers cannot tell these cases apart.
            If Not String.IsNullOrEmpty(TagID) Then
                ' All querying is delegated, and whatever that method returns, including Nothing,
                ' is passed straight through.
                Return SNMPgetAllMonitorsByTagIdAsList(TagID)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Assign a tag to network Interfaces
    ''' </summary>
    ''' <param name="TagId"></param>
    ''' <param name="DeviceID"></param>
    ''' <param name="NetworkInterfaceID"></param>
    ''' <returns></returns>
    Public Function Tags_Assign_Tag_ToNetworkInterface(TagId As String, DeviceId As String, NetworkInterfaceID As Integer) As ActionResult

        ' The result carries Status False with a StatusText naming the missing argument or the
        ' error, or Status True once the insert has completed.
        Dim actionresult As New ActionResult

        Try

            ' Both string keys are checked before any connection is opened; NetworkInterfaceID is
            ' not checked, so zero or negative values are inserted as given.
            If String.IsNullOrEmpty(TagId) Then
                actionresult.Status = False
                actionresult.StatusText = "No TagId supplied"
                Return actionresult
            End If

            If String.IsNullOrEmpty(DeviceId) Then
                actionresult.Status = False
                actionresult.StatusText = "No DeviceId supplied"
                Return actionresult
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then


                ' TagId and DeviceId are bound as parameters while the interface number is joined
                ' into the text; for NetworkInterfaceID 12 the statement ends in "VALUES (@TagId,
                ' @DeviceId, 12)", and 12 is stored in the NodeID column.
                Dim Query As String = "INSERT INTO Tags_NetworkInterfaces (TagId, DeviceId, NodeID) VALUES (@TagId, @DeviceId, " & NetworkInterfaceID & ")"

                Try
                    Using SQLConn As New SqlConnection(Me.mConnectionsString)
                        SQLConn.Open()
                        Using SQLcmd As New SqlCommand
                            SQLcmd.Connection = SQLConn
                            SQLcmd.CommandText = Query
                            SQLcmd.Parameters.AddWithValue("@TagId", TagId)
                            SQLcmd.Parameters.AddWithValue("@DeviceId", DeviceId)
                            ' No existing row is looked for first, so whether a repeated
                            ' assignment adds a duplicate or fails depends on the table's
                            ' constraints; a failure lands in the Catch below.
                            SQLcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    ' Status becomes True only after ExecuteNonQuery returns without throwing.
                    actionresult.Status = True
                    actionresult.StatusText = "Tags_Assign_Tag_ToNetworkInterface Success"
                    Return actionresult
                Catch ex As Exception
                    RaiseEvent LogDBError("Tags_Assign_Tag_ToNetworkInterface : Writing Data failed ", ex.Message())
                    actionresult.Status = False
                    ' StatusText joins the fixed prefix with the exception message, so the cause
                    ' reaches the caller even when nothing handles LogDBError.
                    actionresult.StatusText = "Tags_Assign_Tag_ToNetworkInterface : Writing Data failed " & ex.Message.ToString
                    Return actionresult
                End Try

            End If
            ' This branch mirrors the SQL Server one and uses the same @-prefixed parameter names,
            ' which MySqlCommand also accepts.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Dim Query As String = "INSERT INTO Tags_NetworkInterfaces (TagId, DeviceId, NodeID) VALUES (@TagId, @DeviceId, " & NetworkInterfaceID & ")"

                Try
                    Using SQLConn As New MySqlConnection(Me.mConnectionsString)
                        SQLConn.Open()
                        Using SQLcmd As New MySqlCommand
                            SQLcmd.Connection = SQLConn
                            SQLcmd.CommandText = Query
                            SQLcmd.Parameters.AddWithValue("@TagId", TagId)
                            SQLcmd.Parameters.AddWithValue("@DeviceId", DeviceId)
                            SQLcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    actionresult.Status = True
                    actionresult.StatusText = "Tags_Assign_Tag_ToNetworkInterface Success"
                    Return actionresult
                Catch ex As Exception
                    ' Unlike the MySQL read branches, this branch raises LogDBError whether or not
                    ' DebugDBClass is set.
                    RaiseEvent LogDBError("Tags_Assign_Tag_ToNetworkInterface : Writing Data failed ", ex.Message())
                    actionresult.Status = False
                    actionresult.StatusText = "Tags_Assign_Tag_ToNetworkInterface : Writing Data failed " & ex.Message.ToString
                    Return actionresult
                End Try

            End If

        Catch ex As Exception
            ' Only exceptions escaping the branch Try blocks reach here; the event is raised only
            ' with DebugDBClass, and StatusText holds just the bare message.
            If DebugDBClass Then RaiseEvent LogDBError("Tags_Assign_Tag_ToNetworkInterface ", ex.Message())
            actionresult.Status = False
            actionresult.StatusText = ex.Message.ToString
            Return actionresult
        End Try

    End Function

    ''' <summary>
    ''' Unassign Tag from network interface
    ''' </summary>
    ''' <param name="TagId"></param>
    ''' <param name="DeviceId"></param>
    ''' <param name="NetworkInterfaceID"></param>
    ''' <returns></returns>
    Public Function Tags_UnAssign_Tag_FromNetworkInterface(TagId As String, DeviceId As String, NetworkInterfaceID As Integer) As ActionResult
        Dim actionresult As New ActionResult
        Try
            ' Missing keys return before any connection is opened, with Status False and the
            ' reason in StatusText.
            If String.IsNullOrEmpty(TagId) Then
                actionresult.Status = False
                actionresult.StatusText = "No TagId supplied"
                Return actionresult
            End If

            If String.IsNullOrEmpty(DeviceId) Then
                actionresult.Status = False
                actionresult.StatusText = "No DeviceId supplied"
                Return actionresult
            End If

            ' This method picks its branch through SelectedDatabaseType, while the other methods
            ' here test mDBDatabaseType.
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                Dim Sqlquery As String
                ' Only rows matching all three keys are removed; for TagId "T1", DeviceId "D9" and
                ' NetworkInterfaceID 4, other interfaces of D9 keep their tag "T1".
                Sqlquery = "Delete from Tags_NetworkInterfaces where DeviceID = @DeviceId and TagId = @TagId and Nodeid = " & NetworkInterfaceID

                Try

                    Using sqlcon As New SqlConnection(Me.mConnectionsString)
                        sqlcon.Open()
                        Using sqlcmd As New SqlCommand(Sqlquery, sqlcon)
                            sqlcmd.Parameters.AddWithValue("@DeviceId", DeviceId)
                            sqlcmd.Parameters.AddWithValue("@TagId", TagId)
                            ' The affected row count is ignored, so removing an assignment that
                            ' does not exist still reports Status True with StatusText "TRUE".
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using

                    actionresult.Status = True
                    actionresult.StatusText = "TRUE"
                    Return actionresult

                Catch ex As Exception
                    ' The SQL Server branch always raises the event and puts the message directly
                    ' after the method name in StatusText.
                    RaiseEvent LogDBError("Tags_UnAssign_Tag_FromNetworkInterface : Delete data failed ", ex.Message)
                    actionresult.Status = False
                    actionresult.StatusText = "Tags_UnAssign_Tag_FromNetworkInterface" & ex.Message
                    Return actionresult
                End Try

            End If
            If SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim Sqlquery As String
                Sqlquery = "Delete from Tags_NetworkInterfaces where DeviceID = @DeviceId and TagId = @TagId and Nodeid = " & NetworkInterfaceID

                Try

                    Using sqlcon As New MySqlConnection(Me.mConnectionsString)
                        sqlcon.Open()
                        Using sqlcmd As New MySqlCommand(Sqlquery, sqlcon)
                            sqlcmd.Parameters.AddWithValue("@DeviceId", DeviceId)
                            sqlcmd.Parameters.AddWithValue("@TagId", TagId)
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End Using

                    actionresult.Status = True
                    actionresult.StatusText = "TRUE"
                    Return actionresult

                Catch ex As Exception
                    ' The MySQL branch raises the event only when DebugDBClass is set.
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_UnAssign_Tag_FromNetworkInterface", ex.Message)
                    actionresult.Status = False
                    actionresult.StatusText = "Tags_UnAssign_Tag_FromDevice" & ex.Message
                    Return actionresult
                End Try

            End If

        Catch ex As Exception
            ' Exceptions escaping both branches become Status False with the message appended to a
            ' fixed prefix.
            actionresult.Status = False
            actionresult.StatusText = "Error in Tags_UnAssign_Tag_FromNetworkInterface " & ex.Message
            Return actionresult
        End Try



    End Function

    ''' <summary>
    '''  Check if Tag is Assigned to network interface 
    ''' </summary>
    ''' <param name="TagId"></param>
    ''' <param name="DeviceId"></param>
    ''' <param name="NetworkInterfaceID"></param>
    ''' <returns></returns>
    Public Function Tags_CheckIf_TagIsAssigned_ToNetworkInterface(TagId As String, DeviceId As String, NetworkInterfaceID As Integer) As ActionResult

        Dim actionresult As New ActionResult
        Dim Sqlquery As String
        Dim ds As New DataSet
        Try

            ' Missing keys give Status False with the reason in StatusText, the same Status a
            ' failed query gives, and unlike the Status True with "FALSE" of a clean negative
            ' answer.
            If String.IsNullOrEmpty(TagId) Then
                actionresult.Status = False
                actionresult.StatusText = "No TagId Supplied"
                Return actionresult
            End If
            If String.IsNullOrEmpty(DeviceId) Then
                actionresult.Status = False
                actionresult.StatusText = "No DeviceId Supplied"
                Return actionresult
            End If


            If mDBDatabaseType = DatabaseType.MSSQL Then

                ' Status True only means the query ran. The answer is in StatusText: "TRUE" when
                ' one or more rows match TagId, DeviceId and nodeid, and "FALSE" when none match.
                ' Status False means the query failed, and StatusText then holds the error text.
                Sqlquery = "Select TagID from Tags_NetworkInterfaces where TagId = @TagId and DeviceID = @DeviceId and nodeid = " & NetworkInterfaceID
                Try
                    Using sqlcon As New SqlConnection(Me.mConnectionsString)
                        sqlcon.Open()
                        Using sqlcmd As New SqlCommand(Sqlquery, sqlcon)
                            sqlcmd.Parameters.AddWithValue("@TagId", TagId)
                            sqlcmd.Parameters.AddWithValue("@DeviceId", DeviceId)
                            Using SQlDA As New SqlDataAdapter
                                SQlDA.SelectCommand = sqlcmd
                                SQlDA.Fill(ds)
                                If Not IsNothing(ds) Then
                                    ' Duplicate rows for the same triple still give one answer, so
                                    ' two matches report "TRUE" just as one does.
                                    If ds.Tables(0).Rows.Count >= 1 Then
                                        actionresult.Status = True
                                        actionresult.StatusText = "TRUE"
                                        Return actionresult
                                    Else
                                        actionresult.Status = True
                                        actionresult.StatusText = "FALSE"
                                        Return actionresult
                                    End If
                                Else
                                    actionresult.Status = True
                                    actionresult.StatusText = "FALSE"
                                    Return actionresult
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' A failed query always raises the event with the full exception text, and the
                    ' caller gets Status False with only the message.
                    RaiseEvent LogDBError("Tags_CheckIf_TagIsAssigned_ToNetworkInterface : reading data failed ", ex.ToString)
                    actionresult.Status = False
                    actionresult.StatusText = ex.Message.ToString
                    Return actionresult
                Finally
                    ds = Nothing
                End Try
            End If
            ' The MySQL branch follows the same result convention as the SQL Server branch above:
            ' Status True with "TRUE" or "FALSE", or Status False with the error message.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                Sqlquery = "Select TagID from Tags_NetworkInterfaces where TagId = @TagId and DeviceID = @DeviceId and nodeid = " & NetworkInterfaceID
                Try
                    Using sqlcon As New MySqlConnection(Me.mConnectionsString)
                        sqlcon.Open()
                        Using sqlcmd As New MySqlCommand(Sqlquery, sqlcon)
                            sqlcmd.Parameters.AddWithValue("@TagId", TagId)
                            sqlcmd.Parameters.AddWithValue("@DeviceId", DeviceId)
                            Using SQlDA As New MySqlDataAdapter
                                SQlDA.SelectCommand = sqlcmd
                                SQlDA.Fill(ds)
                                If Not IsNothing(ds) Then
                                    If ds.Tables(0).Rows.Count >= 1 Then
                                        actionresult.Status = True
                                        actionresult.StatusText = "TRUE"
                                        Return actionresult
                                    Else
                                        actionresult.Status = True
                                        actionresult.StatusText = "FALSE"
                                        Return actionresult
                                    End If
                                Else
                                    actionresult.Status = True
                                    actionresult.StatusText = "FALSE"
                                    Return actionresult
                                End If
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    ' The event is raised only with DebugDBClass, but Status False and the message
                    ' are returned either way.
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_CheckIf_TagIsAssigned_ToNetworkInterface", ex.Message())
                    actionresult.Status = False
                    actionresult.StatusText = ex.Message.ToString
                    Return actionresult
                Finally
                    ds = Nothing
                End Try
                Return Nothing

            End If

            ' When neither database type matches, the function returns Nothing instead of an
            ' ActionResult.
            Return Nothing
        Catch ex As Exception
            ' Exceptions outside the branch Try blocks give Status False with a prefixed message
            ' and raise no event.
            actionresult.Status = False
            actionresult.StatusText = "Failed in Tags_CheckIf_TagIsAssigned_ToNetworkInterface " & ex.Message.ToString
            Return actionresult
        End Try

    End Function

    ''' <summary>
    ''' Get all network Interfaces from a tag
    ''' </summary>
    ''' <param name="TagID"></param>
    ''' <returns></returns>
    Public Function Tags_Get_Assigned_NetworkInterfaces_ByTagId(TagID As String) As List(Of SNMP_Interface_status)
        ' The list starts empty and is replaced entirely by the converter's result once the
        ' DataSet is filled.
        Dim listOfneworkInterfaces As New List(Of SNMP_Interface_status)
        Dim Sqlquery As String
        Dim ds As New DataSet
        Dim listOfTags As New List(Of TagData)
        Try
            ' TagID is not validated; a Nothing TagID is sent as an empty string through If(TagID,
            ' ""), so it matches only rows whose TagId is empty instead of failing.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The join bridges two key schemes through devices: tag rows name a DeviceID and
                ' nodeID, while snmpinterfaces rows are keyed by the device's ipaddress in column
                ' device plus nodeID, so a tag row (T1, D9, 4) selects the interface with nodeID 4
                ' on D9's address.
                Sqlquery = " select devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', snmpinterfaces.nodeID As 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size', snmpinterfaces.ifSpeed AS 'Speed (bps)', snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status',  snmpinterfaces.ifOperStatus AS 'Operational Status', snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity,  snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, ifinbps, ifoutbps from snmpinterfaces, Tags_NetworkInterfaces inner join devices On devices.deviceID = Tags_NetworkInterfaces.DeviceID  where devices.deviceID = Tags_NetworkInterfaces.DeviceID and snmpinterfaces.nodeID = Tags_NetworkInterfaces.nodeID and snmpinterfaces.device = devices.ipaddress and Tags_NetworkInterfaces.TagId = @TagId"

                Try

                    Using sqlcon As New SqlConnection(Me.mConnectionsString)
                        sqlcon.Open()
                        Using sqlcmd As New SqlCommand(Sqlquery, sqlcon)
                            sqlcmd.Parameters.AddWithValue("@TagId", If(TagID, ""))
                            Using SQlDA As New SqlDataAdapter
                                SQlDA.SelectCommand = sqlcmd
                                SQlDA.Fill(ds)
                                If Not IsNothing(ds) Then
                                    ' The column order and aliases in the select list shape the
                                    ' DataSet passed to
                                    ' SNMPConvertDatasetDataToSNMP_Interface_Status_List, so any
                                    ' change to them changes what that converter receives.
                                    listOfneworkInterfaces = SNMPConvertDatasetDataToSNMP_Interface_Status_List(ds)
                                Else
                                End If
                            End Using
                        End Using
                    End Using


                    Return listOfneworkInterfaces

                Catch ex As Exception
                    ' A failed read raises the event with the full exception text and returns
                    ' Nothing, not an empty list.
                    RaiseEvent LogDBError("Tags_Get_Assigned_DeviceID_ByTagId : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ds = Nothing
                End Try

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' The query text is identical to the SQL Server branch, so the converter receives
                ' the same column layout from both engines.
                Sqlquery = " select devices.deviceID, devices.ipaddress, snmpinterfaces.ifDescr AS 'Description', snmpinterfaces.ifName AS 'Name', snmpinterfaces.ifAlias AS 'Alias', snmpinterfaces.nodeID As 'Interface ID', snmpinterfaces.ifType AS 'Interface Type', snmpinterfaces.ifMTU AS 'MTU Size', snmpinterfaces.ifSpeed AS 'Speed (bps)', snmpinterfaces.ifPhysAddress AS 'Physical Address', snmpinterfaces.ifAdminStatus AS 'Administrative Status',  snmpinterfaces.ifOperStatus AS 'Operational Status', snmpinterfaces.ifLastChange AS 'Last Change', snmpinterfaces.StatusSeverity,  snmpinterfaces.StatusText, snmpinterfaces.InterfaceType, snmpinterfaces.collectstats, ifinbps, ifoutbps from snmpinterfaces, Tags_NetworkInterfaces inner join devices On devices.deviceID = Tags_NetworkInterfaces.DeviceID  where devices.deviceID = Tags_NetworkInterfaces.DeviceID and snmpinterfaces.nodeID = Tags_NetworkInterfaces.nodeID and snmpinterfaces.device = devices.ipaddress and Tags_NetworkInterfaces.TagId = @TagId"

                Try

                    Using sqlcon As New MySqlConnection(Me.mConnectionsString)
                        sqlcon.Open()
                        Using sqlcmd As New MySqlCommand(Sqlquery, sqlcon)
                            sqlcmd.Parameters.AddWithValue("@TagId", If(TagID, ""))
                            Using SQlDA As New MySqlDataAdapter
                                SQlDA.SelectCommand = sqlcmd
                                SQlDA.Fill(ds)
                                If Not IsNothing(ds) Then

                                    listOfneworkInterfaces = SNMPConvertDatasetDataToSNMP_Interface_Status_List(ds)

                                Else
                                End If
                            End Using
                        End Using
                    End Using


                    Return listOfneworkInterfaces

                Catch ex As Exception
                    ' The event is raised only with DebugDBClass; the caller gets Nothing in
                    ' either case.
                    If DebugDBClass Then RaiseEvent LogDBError("Tags_Get_Assigned_DeviceID_ByTagId", ex.Message())
                    Return Nothing
                End Try

            End If


            ' Reached only when the database type is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            ' Exceptions outside the branch Try blocks return Nothing without raising LogDBError.
            Return Nothing
        End Try
    End Function

End Class
