' Writes connection statistics, saved alert-view queries and SNMP physical-entity asset rows to
' the log database, and reads the alert views back. Each public method branches on the configured
' database type and builds a parameterised statement for SQL Server through SqlClient or for MySQL
' through MySqlClient. Most calls open a fresh connection from mConnectionsString; SaveAlertview's
' SQL Server path instead runs on the shared ConnEvents connection. Failures are reported through
' the LogDBError event, some only when DebugDBClass is set, and are returned as a Boolean, a
' Nothing collection or an ActionResult with Status False. The SQL Server statistics row carries
' six more columns than the MySQL row.
Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports PelbeVel
Imports vb = Microsoft.VisualBasic

Partial Public Class LogDB
    Implements mdInterface.LogDbClass

    ''' <summary>
    ''' Inserts one row into SRCDSTstats from a queued record. It returns False only when an
    ''' exception is thrown. A record rejected by the null checks below raises LogDBError but still
    ''' returns True, so the caller sees the same result as for a successful write.
    ''' </summary>
    Public Function CreateSrcDstStatistics(ByVal indata As DbQueueData, ByVal dbConnection As SqlClient.SqlConnection) As Boolean Implements mdInterface.LogDbClass.CreateSrcDstStatistics


        ' Declared outside the Try so the SQL Server error handler can append the statement text
        ' to its message.
        Dim SQLstring As String = ""

        Try
            ' The checks run in a fixed order, and only the first missing field is reported. For
            ' example, a record with StatSrcIP set but StatDstPort missing raises "DstPort is
            ' Null" and returns True without touching the database.
            If IsNothing(indata.StatSrcIP) Then
                RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data failed - SrcIP is Null ", indata.EventMessage)
                Return True
            End If

            If IsNothing(indata.StatsrcPort) Then
                RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data failed - SrcPort is Null ", indata.EventMessage)
                Return True
            End If

            If IsNothing(indata.StatDstIP) Then
                RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data failed - DstIP is Null ", indata.EventMessage)
                Return True
            End If

            If IsNothing(indata.StatDstPort) Then
                RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data failed - DstPort is Null ", indata.EventMessage)
                Return True
            End If

            If IsNothing(indata.StatProtocol) Then
                RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data failed - StatProtocol is Null ", indata.EventMessage)
                Return True
            End If

            If IsNothing(indata.UTCTime) Then
                RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data failed - UTCTime is Null ", indata.EventMessage)
                Return True
            End If

            If IsNothing(indata.StatStartTime) Then
                RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data failed - StartTime is Null ", indata.EventMessage)
                Return True
            End If

            If IsNothing(indata.Device) Then
                RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data failed - Device is Null ", indata.EventMessage)
                Return True
            End If

            If IsNothing(indata.StatGblIP) Then

            End If

            ' Only these seven strings are replaced by Devicetype members. Any other value is written as it
            ' arrives.
            If indata.DeviceType.Equals("PIX") Then
                indata.DeviceType = Devicetype.PIX
            ElseIf indata.DeviceType.Equals("CISCOVPN") Then
                indata.DeviceType = Devicetype.CISCOVPN
            ElseIf indata.DeviceType.Equals("CISCOACS") Then
                indata.DeviceType = Devicetype.CISCOACS
            ElseIf indata.DeviceType.Equals("MERAKIFW") Then
                indata.DeviceType = Devicetype.MERAKIFW
            ElseIf indata.DeviceType.Equals("MERAKIWIFI") Then
                indata.DeviceType = Devicetype.MERAKIWIFI
            ElseIf indata.DeviceType.Equals("MERAKISW") Then
                indata.DeviceType = Devicetype.MERAKISW
            ElseIf indata.DeviceType.Equals("CISCOFTD") Then
                indata.DeviceType = Devicetype.CISCOFTD
            End If

            ' Only the SQL Server branch writes gblip and gblport. Replacing Nothing or an empty
            ' value with "" means INET_ATON and the parameter both receive a string rather than
            ' Nothing.
            If String.IsNullOrEmpty(indata.StatGblIP) Then
                indata.StatGblIP = ""
            End If
            ' Same normalisation for the port. Unlike the IP check, an empty string is already
            ' acceptable here, so only Nothing is replaced.
            If IsNothing(indata.StatGblPort) Then
                indata.StatGblPort = ""
            End If

            If IsNothing(indata.Category) Then

            End If

            If IsNothing(indata.StatRecvBytes) Then

            End If

            ' Any database type other than MSSQL or MYSQL falls through both branches and reaches
            ' the final Return True without writing anything.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The ROWLOCK hint asks SQL Server to lock at row level for this insert. The
                ' column user is bracketed because USER is a reserved word in T-SQL.
                SQLstring = "INSERT INTO SRCDSTstats with (ROWLOCK) " &
                        "(timecollected,timestarted,eventtag,device,devicetype,srcip,srcport,dstip,dstport,sendbytes,recvbytes,totalbytes,totaltime,reason,protocol,[user],gblip,gblport,SiteType,Site,ThreatLevel,Category)" &
                        " VALUES (@timecollected,@timestarted,@eventtag,@device,@devicetype,@srcip,@srcport,@dstip,@dstport,@sendbytes,@recvbytes,@totalbytes,@totaltime,@reason,@protocol,@user,@gblip,@gblport,@sitetype,@site,@threatlevel,@category)"

                Try

                    ' A new connection is opened for each row and closed by the Using block,
                    ' whatever connection the caller holds.
                    Using SqlConn As New SqlConnection(mConnectionsString)
                        SqlConn.Open()
                        Using dbComm As New SqlCommand()
                            dbComm.Connection = SqlConn
                            dbComm.CommandText = SQLstring
                            ' Only the SQL Server command gets the configured timeout; the MySQL
                            ' command below keeps the provider's default.
                            dbComm.CommandTimeout = _SqlCommandTimeout
                            dbComm.Parameters.AddWithValue("@timecollected", indata.UTCTime)
                            dbComm.Parameters.AddWithValue("@timestarted", indata.StatStartTime)
                            ' If(x, "") substitutes an empty string for Nothing so that every
                            ' optional text parameter carries a value. The required fields were
                            ' already checked above, so they are passed as they are.
                            dbComm.Parameters.AddWithValue("@eventtag", If(indata.EventTag, ""))
                            ' On SQL Server the address conversion happens on the client.
                            ' INET_ATON's result is turned into text with CStr and bound as a
                            ' string parameter, leaving the server to convert it to the column's
                            ' type.
                            dbComm.Parameters.AddWithValue("@device", CStr(INET_ATON(indata.Device)))
                            dbComm.Parameters.AddWithValue("@devicetype", indata.DeviceType)
                            dbComm.Parameters.AddWithValue("@srcip", CStr(INET_ATON(indata.StatSrcIP)))
                            dbComm.Parameters.AddWithValue("@srcport", indata.StatsrcPort)
                            dbComm.Parameters.AddWithValue("@dstip", CStr(INET_ATON(indata.StatDstIP)))
                            dbComm.Parameters.AddWithValue("@dstport", indata.StatDstPort)
                            dbComm.Parameters.AddWithValue("@sendbytes", indata.StatSendBytes)
                            dbComm.Parameters.AddWithValue("@recvbytes", indata.StatRecvBytes)
                            dbComm.Parameters.AddWithValue("@totalbytes", indata.StatTotalBytes)
                            dbComm.Parameters.AddWithValue("@totaltime", indata.StatTimeSec)
                            dbComm.Parameters.AddWithValue("@reason", If(indata.StatReason, ""))
                            dbComm.Parameters.AddWithValue("@protocol", indata.StatProtocol)
                            dbComm.Parameters.AddWithValue("@user", If(indata.StatUser, ""))
                            ' StatGblIP was forced to "" above when missing, so INET_ATON is
                            ' called here with an empty string rather than Nothing.
                            dbComm.Parameters.AddWithValue("@gblip", CStr(INET_ATON(indata.StatGblIP)))
                            dbComm.Parameters.AddWithValue("@gblport", indata.StatGblPort)
                            dbComm.Parameters.AddWithValue("@sitetype", If(indata.SiteType, ""))
                            dbComm.Parameters.AddWithValue("@site", If(indata.Site, ""))
                            dbComm.Parameters.AddWithValue("@threatlevel", If(indata.ThreatLevel, ""))
                            dbComm.Parameters.AddWithValue("@category", If(indata.Category, ""))
                            dbComm.ExecuteNonQuery()
                        End Using
                    End Using

                Catch ex As Exception
                    ' The full exception and the statement text are reported before returning
                    ' False, so a failed insert is visible even when DebugDBClass is off.
                    RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data to MSSql failed ", ex.ToString & " SQLString " & SQLstring)
                    Return False
                End Try
                Return True
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                SQLstring = "INSERT INTO SRCDSTstats " &
                         "(timecollected,timestarted,eventtag,device,devicetype,srcip,srcport,dstip,dstport,sendbytes,recvbytes,totalbytes,totaltime,reason,protocol,user)" &
                         " VALUES (@timecollected,@timestarted,@eventtag,INET_ATON(@device),@devicetype,INET_ATON(@srcip),@srcport,INET_ATON(@dstip),@dstport,@sendbytes,@recvbytes,@totalbytes,@totaltime,@reason,@protocol,@user)"

                Try
                    Using SqlConn As New MySqlConnection(mConnectionsString)
                        SqlConn.Open()
                        Using dbComm As New MySqlCommand()
                            dbComm.Connection = SqlConn
                            dbComm.CommandText = SQLstring
                            dbComm.Parameters.AddWithValue("@timecollected", indata.UTCTime)
                            dbComm.Parameters.AddWithValue("@timestarted", indata.StatStartTime)
                            dbComm.Parameters.AddWithValue("@eventtag", If(indata.EventTag, ""))
                            ' The device is passed in its string form; MySQL's INET_ATON in the
                            ' VALUES list converts it.
                            dbComm.Parameters.AddWithValue("@device", indata.Device.ToString)
                            dbComm.Parameters.AddWithValue("@devicetype", indata.DeviceType)
                            dbComm.Parameters.AddWithValue("@srcip", indata.StatSrcIP)
                            dbComm.Parameters.AddWithValue("@srcport", indata.StatsrcPort)
                            dbComm.Parameters.AddWithValue("@dstip", indata.StatDstIP)
                            dbComm.Parameters.AddWithValue("@dstport", indata.StatDstPort)
                            dbComm.Parameters.AddWithValue("@sendbytes", indata.StatSendBytes)
                            dbComm.Parameters.AddWithValue("@recvbytes", indata.StatRecvBytes)
                            dbComm.Parameters.AddWithValue("@totalbytes", indata.StatTotalBytes)
                            dbComm.Parameters.AddWithValue("@totaltime", indata.StatTimeSec)
                            dbComm.Parameters.AddWithValue("@reason", If(indata.StatReason, ""))
                            dbComm.Parameters.AddWithValue("@protocol", indata.StatProtocol)
                            dbComm.Parameters.AddWithValue("@user", If(indata.StatUser, ""))
                            dbComm.ExecuteNonQuery()
                        End Using
                    End Using
                Catch ex As Exception
                    ' Unlike the SQL Server handler, this message carries only the exception and
                    ' not the statement text.
                    RaiseEvent LogDBError("CreateSrcDstStatistics : Writing data Mysql failed ", ex.ToString)
                    Return False
                End Try
                Return True
            End If

            Return True

        Catch ex As Exception
            ' Exceptions raised outside the two insert blocks are reported only in debug mode, but
            ' they still make the method return False.
            If DebugDBClass Then
                RaiseEvent LogDBError("CreateSrcDstStatistics ", ex.ToString)
            End If
            Return False
        Finally
            SQLstring = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Writes to SQL Server through ConnEvents, or to MySQL on its own connection. Failures are
    ''' reported through LogDBError, as the caller gets no result.
    ''' </summary>
    Public Sub SaveAlertview(ByVal AlertViewName As String, ByVal SQLAlertView As String, Optional ByVal AlertViewDescription As String = "") Implements mdInterface.LogDbClass.SaveAlertview

        ' Both providers accept @-prefixed named parameters, so the same statement text serves
        ' MySQL and SQL Server.
        Dim SQLstring As String = "insert into AlertView (name,description, sqlstring) values(@name, @description, @sqlstring)"

        Try

            ' MySQL gets its own short-lived connection. The Return keeps execution from falling
            ' through into the SQL Server code below.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Using MyConn As New MySqlConnection(mConnectionsString)
                    MyConn.Open()
                    Using MyComm As New MySqlCommand(SQLstring, MyConn)
                        MyComm.Parameters.AddWithValue("@name", If(AlertViewName, ""))
                        MyComm.Parameters.AddWithValue("@description", If(AlertViewDescription, ""))
                        MyComm.Parameters.AddWithValue("@sqlstring", If(SQLAlertView, ""))
                        MyComm.ExecuteNonQuery()
                    End Using
                End Using
                Return
            End If
            ' Any database type other than MYSQL is written through ConnEvents. This connection is
            ' neither opened nor closed here, so it must already be open when this method is
            ' called.
            Using myComm As New SqlCommand(SQLstring, ConnEvents)
                ' Nothing arguments are stored as empty strings, so a name, description or query
                ' is never written as NULL by this method.
                myComm.Parameters.AddWithValue("@name", If(AlertViewName, ""))
                myComm.Parameters.AddWithValue("@description", If(AlertViewDescription, ""))
                myComm.Parameters.AddWithValue("@sqlstring", If(SQLAlertView, ""))
                myComm.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Every failure is reported, whatever DebugDBClass says, together with the statement
            ' text.
            RaiseEvent LogDBError("SaveAlertView", ex.ToString & " sqlString " & SQLstring)
        End Try

    End Sub

    ''' <summary>
    ''' Reads every AlertView row into a new AlertViewCollection, one AlertViewSettings per row. It
    ''' returns an empty collection when the table has no rows. It returns Nothing on any error,
    ''' when the fill yields no table, or when the database type is neither MSSQL nor MYSQL.
    ''' </summary>
    Public Function getAllAlertViews() As AlertViewCollection Implements mdInterface.LogDbClass.getAllAlertViews
        Dim aColumn(,) As String = New String(3, 0) {}
        ' The columns are read by position below, so this SELECT * relies on the table's column
        ' order being id, name, description, sqlstring.
        Dim SQLstring As String = "Select * from AlertView"
        Dim ds As New DataSet
        Dim myRow As DataRow
        Dim myAlertview As AlertViewSettings
        Dim myAlertViewCollection As New AlertViewCollection

        ' The SQL Server and MySQL blocks are identical apart from the provider classes used for
        ' the connection, command and adapter.
        If mDBDatabaseType = DatabaseType.MSSQL Then
            Try

                Using SqlConn As New SqlConnection(mConnectionsString)
                    SqlConn.Open()
                    Using dbComm As New SqlCommand(SQLstring, SqlConn)
                        Using da As New SqlDataAdapter()
                            da.SelectCommand = dbComm
                            ' Fill opens nothing new here; it uses the already open SqlConn
                            ' through the select command and adds the result as the DataSet's
                            ' first table.
                            da.Fill(ds)
                            ' A SELECT normally produces a table even when it has no rows, so a
                            ' table with zero rows yields an empty collection rather than Nothing.
                            If ds.Tables.Count > 0 Then

                                For Each myRow In ds.Tables(0).Rows
                                    myAlertview = New AlertViewSettings
                                    ' Convert.ToString turns a DBNull column into an empty string,
                                    ' so a NULL description or query becomes "" instead of
                                    ' throwing.
                                    myAlertview.ID = Convert.ToString(myRow(0))
                                    myAlertview.Name = Convert.ToString(myRow(1))
                                    myAlertview.Description = Convert.ToString(myRow(2))
                                    myAlertview.AlertViewSQLString = Convert.ToString(myRow(3))
                                    myAlertViewCollection.Add(myAlertview)
                                Next
                                ' The returned reference is evaluated before the Finally block
                                ' runs, so setting myAlertViewCollection to Nothing there does not
                                ' affect what the caller receives.
                                Return myAlertViewCollection
                            End If
                        End Using
                    End Using
                End Using
                Return Nothing
            Catch ex As Exception
                ' Read errors are reported only in debug mode; otherwise the caller just gets
                ' Nothing and cannot tell an error from the no-table case.
                If DebugDBClass Then
                    RaiseEvent LogDBError("GetAllAlertViews", ex.ToString & " sqlString " & SQLstring)
                End If
                Return Nothing
            Finally
                ' These assignments only clear local variables after the result has been fixed.
                myAlertViewCollection = Nothing
                myAlertview = Nothing
                ds = Nothing
            End Try
        ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
            Try

                Using SqlConn As New MySqlConnection(mConnectionsString)
                    SqlConn.Open()
                    Using dbComm As New MySqlCommand(SQLstring, SqlConn)
                        Using da As New MySqlDataAdapter()
                            da.SelectCommand = dbComm
                            da.Fill(ds)
                            If ds.Tables.Count > 0 Then

                                ' Same row-to-settings mapping as the SQL Server branch, with the
                                ' same positional column order.
                                For Each myRow In ds.Tables(0).Rows
                                    myAlertview = New AlertViewSettings
                                    myAlertview.ID = Convert.ToString(myRow(0))
                                    myAlertview.Name = Convert.ToString(myRow(1))
                                    myAlertview.Description = Convert.ToString(myRow(2))
                                    myAlertview.AlertViewSQLString = Convert.ToString(myRow(3))
                                    myAlertViewCollection.Add(myAlertview)
                                Next
                                Return myAlertViewCollection
                            End If
                        End Using
                    End Using
                End Using
                Return Nothing
            Catch ex As Exception
                If DebugDBClass Then
                    RaiseEvent LogDBError("GetAllAlertViews", ex.ToString & " sqlString " & SQLstring)
                End If
                Return Nothing
            Finally
                myAlertViewCollection = Nothing
                myAlertview = Nothing
                ds = Nothing
            End Try
        End If
        ' Reached only when the database type is neither MSSQL nor MYSQL.
        Return Nothing

    End Function

    ''' <summary>
    ''' Inserts one row for a physical entity of a device and reports the outcome in an ActionResult
    ''' instead of a Boolean. Status is True only after ExecuteNonQuery has completed. StatusText
    ''' carries a fixed success message or the exception message.
    ''' </summary>
    Public Function Add_Asset_HW_EntityPhysical(ByVal Asset As SNMP_CiscoEntityPhysical) As ActionResult
        Dim actRes As New ActionResult
        Try
            ' A missing asset or a missing DeviceID is rejected before any connection is opened,
            ' each with its own StatusText.
            If IsNothing(Asset) Then
                actRes.Status = False
                actRes.StatusText = "Asset is Empty"
                Return actRes
            End If
            If String.IsNullOrEmpty(Asset.DeviceID) Then
                actRes.Status = False
                actRes.StatusText = "DeviceID is Empty"
                Return actRes
            End If

            ' If the database type is neither MSSQL nor MYSQL, neither branch runs and the
            ' function ends without an explicit Return, giving the caller ActionResult's default
            ' value.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The SQL Server table names its columns with the entPhysical prefix. The MySQL
                ' table below stores the same values under shorter names, for example Description
                ' instead of entPhysicalDescr, so a schema change must be made in both statements.
                Dim SQLstring As String = "INSERT INTO Asset_HW_EntityPhysical (DeviceID, entIndex, entPhysicalIndex, entPhysicalDescr, entPhysicalVendorType, entPhysicalContainedIn, entPhysicalClass, entPhysicalParentRelPos, entPhysicalName, entPhysicalHardwareRev, entPhysicalFirmwareRev, entPhysicalSoftwareRev, entPhysicalSerialNum, entPhysicalMfgName, entPhysicalModelName, entPhysicalAlias, entPhysicalAssetID, entPhysicalFRU) VALUES (@DeviceID,@entIndex,@entPhysicalIndex,@entPhysicalDescr,@entPhysicalVendorType,@entPhysicalContainedIn,@entPhysicalClass,@entPhysicalParentRelPos,@entPhysicalName,@entPhysicalHardwareRev,@entPhysicalFirmwareRev,@entPhysicalSoftwareRev,@entPhysicalSerialNum,@entPhysicalMfgName,@entPhysicalModelName,@entPhysicalAlias,@entPhysicalAssetID,@entPhysicalFRU)"
                Try
                    Using SqlConn As New SqlConnection(mConnectionsString)
                        SqlConn.Open()
                        Using dbComm As New SqlCommand()
                            dbComm.Connection = SqlConn
                            dbComm.CommandText = SQLstring
                            ' DeviceID is bound as it is because the check above guarantees it is
                            ' neither Nothing nor empty.
                            dbComm.Parameters.AddWithValue("@DeviceID", Asset.DeviceID)
                            ' The asset's Index property fills the entIndex column, which is
                            ' separate from entPhysicalIndex.
                            dbComm.Parameters.AddWithValue("@entIndex", Asset.Index)
                            dbComm.Parameters.AddWithValue("@entPhysicalIndex", Asset.entPhysicalIndex)
                            dbComm.Parameters.AddWithValue("@entPhysicalDescr", If(Asset.entPhysicalDescr, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalVendorType", If(Asset.entPhysicalVendorType, ""))
                            ' The containment, class, position and FRU values are bound without a
                            ' fallback; only the text fields are coalesced to "".
                            dbComm.Parameters.AddWithValue("@entPhysicalContainedIn", Asset.entPhysicalContainedIn)
                            dbComm.Parameters.AddWithValue("@entPhysicalClass", Asset.entPhysicalClass)
                            dbComm.Parameters.AddWithValue("@entPhysicalParentRelPos", Asset.entPhysicalParentRelPos)
                            dbComm.Parameters.AddWithValue("@entPhysicalName", If(Asset.entPhysicalName, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalHardwareRev", If(Asset.entPhysicalHardwareRev, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalFirmwareRev", If(Asset.entPhysicalFirmwareRev, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalSoftwareRev", If(Asset.entPhysicalSoftwareRev, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalSerialNum", If(Asset.entPhysicalSerialNum, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalMfgName", If(Asset.entPhysicalMfgName, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalModelName", If(Asset.entPhysicalModelName, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalAlias", If(Asset.entPhysicalAlias, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalAssetID", If(Asset.entPhysicalAssetID, ""))
                            dbComm.Parameters.AddWithValue("@entPhysicalFRU", Asset.entPhysicalFRU)
                            dbComm.ExecuteNonQuery()
                        End Using
                    End Using
                    actRes.Status = True
                    actRes.StatusText = "Asset Added Succesfully"
                    Return actRes
                Catch ex As Exception
                    ' Write failures on SQL Server are always reported, but only with ex.Message,
                    ' and the same message is copied into StatusText for the caller.
                    RaiseEvent LogDBError("Add_Asset_HW_EntityPhysical : Writing Data failed ", ex.Message)
                    actRes.Status = False
                    actRes.StatusText = "Add_Asset_HW_EntityPhysical : Writing Data failed " & ex.Message
                    Return actRes
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' Same values as the SQL Server insert, bound in the same order under the MySQL
                ' table's column names.
                Dim SQLstring As String = "INSERT INTO Asset_HW_EntityPhysical (DeviceID, entIndex, PhysicalIndex, Description, VendorType, ContainedIn, Class, ParentRelPos, Name, HardwareRev, FirmwareRev, SoftwareRev, SerialNumber, MfgName, ModelName, Alias, AssetID, FRU) VALUES (@DeviceID,@entIndex,@PhysicalIndex,@Description,@VendorType,@ContainedIn,@Class,@ParentRelPos,@Name,@HardwareRev,@FirmwareRev,@SoftwareRev,@SerialNumber,@MfgName,@ModelName,@Alias,@AssetID,@FRU)"
                Try
                    Using SqlConn As New MySqlConnection(mConnectionsString)
                        SqlConn.Open()
                        Using dbComm As New MySqlCommand()
                            dbComm.Connection = SqlConn
                            dbComm.CommandText = SQLstring
                            ' DeviceID needs no fallback here either, for the same reason as in
                            ' the SQL Server branch.
                            dbComm.Parameters.AddWithValue("@DeviceID", Asset.DeviceID)
                            dbComm.Parameters.AddWithValue("@entIndex", Asset.Index)
                            dbComm.Parameters.AddWithValue("@PhysicalIndex", Asset.entPhysicalIndex)
                            dbComm.Parameters.AddWithValue("@Description", If(Asset.entPhysicalDescr, ""))
                            dbComm.Parameters.AddWithValue("@VendorType", If(Asset.entPhysicalVendorType, ""))
                            dbComm.Parameters.AddWithValue("@ContainedIn", Asset.entPhysicalContainedIn)
                            dbComm.Parameters.AddWithValue("@Class", Asset.entPhysicalClass)
                            dbComm.Parameters.AddWithValue("@ParentRelPos", Asset.entPhysicalParentRelPos)
                            dbComm.Parameters.AddWithValue("@Name", If(Asset.entPhysicalName, ""))
                            dbComm.Parameters.AddWithValue("@HardwareRev", If(Asset.entPhysicalHardwareRev, ""))
                            dbComm.Parameters.AddWithValue("@FirmwareRev", If(Asset.entPhysicalFirmwareRev, ""))
                            dbComm.Parameters.AddWithValue("@SoftwareRev", If(Asset.entPhysicalSoftwareRev, ""))
                            dbComm.Parameters.AddWithValue("@SerialNumber", If(Asset.entPhysicalSerialNum, ""))
                            dbComm.Parameters.AddWithValue("@MfgName", If(Asset.entPhysicalMfgName, ""))
                            dbComm.Parameters.AddWithValue("@ModelName", If(Asset.entPhysicalModelName, ""))
                            dbComm.Parameters.AddWithValue("@Alias", If(Asset.entPhysicalAlias, ""))
                            dbComm.Parameters.AddWithValue("@AssetID", If(Asset.entPhysicalAssetID, ""))
                            dbComm.Parameters.AddWithValue("@FRU", Asset.entPhysicalFRU)
                            dbComm.ExecuteNonQuery()
                        End Using
                    End Using
                    actRes.Status = True
                    actRes.StatusText = "Asset Added Succesfully"
                    Return actRes
                Catch ex As Exception
                    ' Unlike some MySQL handlers in this class, this one raises LogDBError
                    ' unconditionally, matching the SQL Server branch.
                    RaiseEvent LogDBError("Add_Asset_HW_EntityPhysical : Writing data failed ", ex.Message)
                    actRes.Status = False
                    actRes.StatusText = "Add_Asset_HW_EntityPhysical : Writing Data failed " & ex.Message
                    Return actRes
                End Try
            End If
        Catch ex As Exception
            ' Errors outside the insert blocks are reported only in debug mode, but the caller
            ' always gets Status False with the message.
            If DebugDBClass Then
                RaiseEvent LogDBError("Add_Asset_HW_EntityPhysical ", ex.Message)
            End If
            actRes.Status = False
            actRes.StatusText = "Add_Asset_HW_EntityPhysical " & ex.Message
            Return actRes
        End Try
    End Function

    ''' <summary>
    ''' Removes every Asset_HW_EntityPhysical row for one device and returns the outcome in an
    ''' ActionResult. This method branches on SelectedDatabaseType, not on mDBDatabaseType.
    ''' </summary>
    Public Function Delete_Asset_HW_EntityPhysical(ByVal DeviceID As String) As ActionResult

        Dim actRes As New ActionResult
        Try
            ' An empty or missing DeviceID is rejected so the DELETE never runs against an empty
            ' key.
            If String.IsNullOrEmpty(DeviceID) Then
                actRes.Status = False
                actRes.StatusText = "DeviceID Empty"
                Return actRes
            End If
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' The parameterised WHERE clause deletes all rows for the device in one statement.
                Dim SQLStr As String = "Delete from Asset_HW_EntityPhysical where DeviceID = @DeviceID"
                Try
                    Using SqlConn As New SqlConnection(mConnectionsString)
                        SqlConn.Open()
                        Using cmd As New SqlCommand(SQLStr, SqlConn)
                            cmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            ' The affected-row count is ignored, so a device with no stored rows
                            ' still reports success.
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    ' Status True means only that the statement ran without an exception, not that
                    ' any rows existed.
                    actRes.Status = True
                    actRes.StatusText = "Physical EntityData Deleted success"
                    Return actRes
                Catch ex As Exception
                    ' On SQL Server a failed delete always raises LogDBError before the failure is
                    ' returned.
                    RaiseEvent LogDBError("Delete_Asset_HW_EntityPhysical : Delete data failed ", ex.Message)
                    actRes.Status = False
                    actRes.StatusText = "Delete Physical Entity Data failed : " & ex.Message.ToString
                    Return actRes
                End Try
            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim SQLStr As String = "Delete from Asset_HW_EntityPhysical where DeviceID = @DeviceID"
                Try
                    Using SqlConn As New MySqlConnection(mConnectionsString)
                        SqlConn.Open()
                        Using cmd As New MySqlCommand(SQLStr, SqlConn)
                            cmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    actRes.Status = True
                    actRes.StatusText = "Physical EntityData Deleted success"
                    Return actRes
                Catch ex As Exception
                    ' On MySQL a failed delete is reported only in debug mode, although StatusText
                    ' always carries the message.
                    If DebugDBClass Then
                        RaiseEvent LogDBError("Delete_Asset_HW_EntityPhysical", ex.Message)
                    End If
                    actRes.Status = False
                    actRes.StatusText = "Delete Physical Entity Data failed : " & ex.Message.ToString
                    Return actRes
                End Try
            End If

        Catch ex As Exception
            ' Unexpected errors outside the two branches raise no event; the caller learns of them
            ' only through StatusText.
            actRes.Status = False
            actRes.StatusText = "Delete Physical Entity Data failed : " & ex.Message.ToString
            Return actRes
        End Try
    End Function

End Class
