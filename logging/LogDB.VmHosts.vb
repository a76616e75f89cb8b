' Reads and writes rows of the vmInfrastructureHost table for the LogDB class, mapping each row to
' and from a PelbeVel.vmInfrastructureHost object. Each method picks its code path from
' mDBDatabaseType. It runs the same SQL through SqlClient for MSSQL or MySqlClient for MYSQL,
' opening a fresh connection from mConnectionsString that its Using blocks dispose. The two
' readers select the same fourteen columns in the same order and map them by position, turning
' database NULLs into empty strings or zero. Exceptions are caught, sometimes reported through the
' LogDBError event, and turned into Nothing or False, so callers test return values instead of
' catching. The writer calls vmcheckIfInfrastructureHostIsMappedByInstanceUUID first and inserts
' nothing when that returns True.
Option Strict On
Option Explicit On

Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports PelbeVel.vmerrorhandling
Imports PelbeVel.CommonTypes
Imports logging.LogDB.DatabaseType
Imports logging.LogDB.postgresdatabaseType
Imports logging.LogDB.databaseobjectIDtype
Imports System.Data.Common
Imports System.Data
Imports System.Runtime.CompilerServices

''' <summary>
''' LogDB Class. Handles all functions related to the database output
''' </summary>
Partial Public Class LogDB
    Implements mdInterface.LogDbClass

#Region "Infrastructure Hosts"
    ''' <summary>
    ''' vmgetInfrastructureHostsByVirtualInfrastructureID : will return all infrastructure hosts 
    ''' </summary>
    ''' <returns>List of all infrastructure, can be 0 or NOTHING</returns>
    Public Function vmgetInfrastructureHostsByVirtualInfrastructureID(ByVal vmInfrastructureID As String) As List(Of PelbeVel.vmInfrastructureHost)
        ' The DataSet is shared by both database branches, but only one branch runs per call. The
        ' method returns a list, possibly empty, when the query succeeds. It returns Nothing on a
        ' caught failure or when the database type is neither MSSQL nor MYSQL, so Nothing and an
        ' empty list mean different things to the caller.
        Dim ds As New DataSet
        ' Collects one host per returned row; this list object is what the caller receives on
        ' success.
        Dim vmInfrastructureHost As New List(Of PelbeVel.vmInfrastructureHost)
        Try
            ' Every path inside this branch returns, so control reaches the MYSQL check only when
            ' the type is not MSSQL.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The column order here fixes the ordinals used below: DeviceID is dr(0),
                ' PowerState dr(3), Hostname dr(6), CPUCount dr(11) and CPUMhz dr(13). Inserting
                ' or reordering a column means renumbering every dr(n) in both branches and in
                ' vmgetInfrastructureHostByDeviceID.
                Dim SQLCommand As String = "Select DeviceID, vmInfrastructureID, vmInstanceUUID, PowerState, HostState, HostVersion, Hostname, IPAddress, ProductName, ProductVersion, ProductBuild, CPUCount, CPUCores, CPUMhz from vmInfrastructureHost where vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using SQLconn As New System.Data.SqlClient.SqlConnection(mConnectionsString)
                        SQLconn.Open()
                        Using SQLcmd As New System.Data.SqlClient.SqlCommand(SQLCommand, SQLconn)
                            ' A Nothing ID is sent as an empty string rather than a null parameter
                            ' value, so the query still runs and matches only rows whose stored ID
                            ' is empty.
                            SQLcmd.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            ' The adapter needs only a SelectCommand; the connection is already
                            ' open, so Fill uses it as it is.
                            Using da As New SqlDataAdapter
                                da.SelectCommand = SQLcmd
                                ' Fill places the result in ds.Tables(0); with no matching rows
                                ' the table exists but has no rows.
                                da.Fill(ds)
                                ' Rows.Count is an Integer, so this test holds whenever Fill
                                ' succeeds; a query with no matches runs the loop zero times and
                                ' returns the empty list.
                                If Not IsNothing(ds.Tables(0).Rows.Count) Then
                                    For Each dr As DataRow In ds.Tables(0).Rows
                                        Dim host As New PelbeVel.vmInfrastructureHost
                                        ' These first three columns are read without a DBNull
                                        ' check; DBNull.ToString yields an empty string, so a NULL
                                        ' here also becomes "".
                                        host.DeviceID = dr(0).ToString
                                        host.vmInfrastructureID = dr(1).ToString
                                        host.vmInstanceUUID = dr(2).ToString
                                        ' Each nullable text column follows the same pattern: a
                                        ' NULL maps to an empty string instead of being assigned
                                        ' as DBNull.
                                        If Not IsDBNull(dr(3)) Then
                                            host.PowerState = (dr(3).ToString)
                                        Else
                                            host.PowerState = ""
                                        End If
                                        If Not IsDBNull(dr(4)) Then
                                            host.HostState = dr(4).ToString
                                        Else
                                            host.HostState = ""
                                        End If
                                        If Not IsDBNull(dr(5)) Then
                                            host.HostVersion = CType(dr(5), String)
                                        Else
                                            host.HostVersion = ""
                                        End If
                                        If Not IsDBNull(dr(6)) Then
                                            host.Hostname = CType(dr(6), String)
                                        Else
                                            host.Hostname = ""
                                        End If
                                        If Not IsDBNull(dr(7)) Then
                                            host.IPAddress = CType(dr(7), String)
                                        Else
                                            host.IPAddress = ""
                                        End If
                                        If Not IsDBNull(dr(8)) Then
                                            host.ProductName = dr(8).ToString
                                        Else
                                            host.ProductName = ""
                                        End If
                                        If Not IsDBNull(dr(9)) Then
                                            host.ProductVersion = dr(9).ToString
                                        Else
                                            host.ProductVersion = ""
                                        End If
                                        If Not IsDBNull(dr(10)) Then
                                            host.ProductBuild = dr(10).ToString
                                        Else
                                            host.ProductBuild = ""
                                        End If

                                        ' The three CPU columns are converted with CType to
                                        ' Integer and read as 0 when NULL, so a 0 can mean a
                                        ' stored zero or a missing value. A stored value that
                                        ' cannot convert to Integer throws, and the Catch then
                                        ' returns Nothing for the whole call, discarding hosts
                                        ' already mapped.
                                        If Not IsDBNull(dr(11)) Then
                                            host.CPUCount = CType(dr(11), Integer)
                                        Else
                                            host.CPUCount = 0
                                        End If
                                        If Not IsDBNull(dr(12)) Then
                                            host.CPUCores = CType(dr(12), Integer)
                                        Else
                                            host.CPUCores = 0
                                        End If
                                        If Not IsDBNull(dr(13)) Then
                                            host.CPUMhz = CType(dr(13), Integer)
                                        Else
                                            host.CPUMhz = 0
                                        End If
                                        ' Hosts are appended in the order the database returns
                                        ' rows; the SELECT has no ORDER BY, so that order is not
                                        ' fixed.
                                        vmInfrastructureHost.Add(host)
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    ' Reached only after the Using blocks have disposed the adapter, command and
                    ' connection.
                    Return vmInfrastructureHost
                Catch ex As Exception
                    ' This branch reports every failure with ex.ToString, which includes the stack
                    ' trace. The MYSQL branch below reports only ex.Message, and only when
                    ' DebugDBClass is set.
                    RaiseEvent LogDBError("vmgetInfrastructureHostsByVirtualInfrastructureID : reading data failed ", ex.ToString())
                    Return Nothing
                Finally
                    ' Finally runs after the return value has been chosen; clearing ds does not
                    ' touch the returned list, which holds separately built host objects.
                    ds = Nothing
                End Try
            End If

            ' Same query, mapping and return rules as the MSSQL branch, using the MySQL client
            ' classes.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim SQLCommand As String = "Select DeviceID, vmInfrastructureID, vmInstanceUUID, PowerState, HostState, HostVersion, Hostname, IPAddress, ProductName, ProductVersion, ProductBuild, CPUCount, CPUCores, CPUMhz from vmInfrastructureHost where vmInfrastructureID = @vmInfrastructureID"
                Try
                    Using SQLconn As New MySqlConnection(mConnectionsString)
                        SQLconn.Open()
                        Using SQLcmd As New MySqlCommand(SQLCommand, SQLconn)
                            ' The SQL text and the @-prefixed parameter name are identical to the
                            ' MSSQL branch.
                            SQLcmd.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = SQLcmd
                                da.Fill(ds)
                                If Not IsNothing(ds.Tables(0).Rows.Count) Then
                                    ' The mapping below repeats the MSSQL branch column for
                                    ' column; a change to one must be made in both.
                                    For Each dr As DataRow In ds.Tables(0).Rows
                                        Dim host As New PelbeVel.vmInfrastructureHost
                                        host.DeviceID = dr(0).ToString
                                        host.vmInfrastructureID = dr(1).ToString
                                        host.vmInstanceUUID = dr(2).ToString
                                        If Not IsDBNull(dr(3)) Then
                                            host.PowerState = (dr(3).ToString)
                                        Else
                                            host.PowerState = ""
                                        End If
                                        If Not IsDBNull(dr(4)) Then
                                            host.HostState = dr(4).ToString
                                        Else
                                            host.HostState = ""
                                        End If
                                        If Not IsDBNull(dr(5)) Then
                                            host.HostVersion = CType(dr(5), String)
                                        Else
                                            host.HostVersion = ""
                                        End If
                                        If Not IsDBNull(dr(6)) Then
                                            host.Hostname = CType(dr(6), String)
                                        Else
                                            host.Hostname = ""
                                        End If
                                        If Not IsDBNull(dr(7)) Then
                                            host.IPAddress = CType(dr(7), String)
                                        Else
                                            host.IPAddress = ""
                                        End If
                                        If Not IsDBNull(dr(8)) Then
                                            host.ProductName = dr(8).ToString
                                        Else
                                            host.ProductName = ""
                                        End If
                                        If Not IsDBNull(dr(9)) Then
                                            host.ProductVersion = dr(9).ToString
                                        Else
                                            host.ProductVersion = ""
                                        End If
                                        If Not IsDBNull(dr(10)) Then
                                            host.ProductBuild = dr(10).ToString
                                        Else
                                            host.ProductBuild = ""
                                        End If

                                        If Not IsDBNull(dr(11)) Then
                                            host.CPUCount = CType(dr(11), Integer)
                                        Else
                                            host.CPUCount = 0
                                        End If
                                        If Not IsDBNull(dr(12)) Then
                                            host.CPUCores = CType(dr(12), Integer)
                                        Else
                                            host.CPUCores = 0
                                        End If
                                        If Not IsDBNull(dr(13)) Then
                                            host.CPUMhz = CType(dr(13), Integer)
                                        Else
                                            host.CPUMhz = 0
                                        End If
                                        vmInfrastructureHost.Add(host)
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return vmInfrastructureHost
                Catch ex As Exception
                    ' Without DebugDBClass a MySQL failure raises no event, and the caller sees
                    ' only Nothing.
                    If Me.DebugDBClass = True Then
                        RaiseEvent LogDBError("vmgetInfrastructureHostsByVirtualInfrastructureID", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If


            ' Reached when mDBDatabaseType is neither MSSQL nor MYSQL; no query is run.
            Return Nothing
        Catch ex As Exception
            ' Exceptions thrown outside the inner Try blocks end here with no event raised.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' vmgetInfrastructureHostByDeviceID : will return information about a host 
    ''' </summary>
    ''' <returns>Host, only one entry, if it is NOTHING then it 
    '''          could not be found</returns>
    Public Function vmgetInfrastructureHostByDeviceID(ByVal DeviceID As String) As PelbeVel.vmInfrastructureHost
        ' Returns at most one host because the loop returns on the first row. If several rows
        ' share a DeviceID the rest are ignored, and the query has no ORDER BY, so which row comes
        ' first is up to the database.
        Dim ds As New DataSet
        Try
            ' A Nothing or empty DeviceID returns Nothing without opening a connection, which is
            ' why the parameter below needs no null coalescing.
            If String.IsNullOrEmpty(DeviceID) = True Then Return Nothing
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Dim SQLCommand As String = "Select DeviceID, vmInfrastructureID, vmInstanceUUID, PowerState, HostState, HostVersion, Hostname, IPAddress, ProductName, ProductVersion, ProductBuild, CPUCount, CPUCores, CPUMhz from vmInfrastructureHost where DeviceID = @DeviceID"
                Try
                    Using SQLconn As New System.Data.SqlClient.SqlConnection(mConnectionsString)
                        SQLconn.Open()
                        Using SQLcmd As New System.Data.SqlClient.SqlCommand(SQLCommand, SQLconn)
                            ' The DeviceID is bound exactly as given, with no lower-casing or
                            ' trimming.
                            SQLcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using da As New SqlDataAdapter
                                da.SelectCommand = SQLcmd
                                da.Fill(ds)
                                ' After a successful Fill, Rows is a collection object; an empty
                                ' result skips the loop and falls through to the Return Nothing
                                ' after the Using blocks.
                                If Not IsNothing(ds.Tables(0).Rows) Then
                                    For Each dr As DataRow In ds.Tables(0).Rows
                                        Dim host As New PelbeVel.vmInfrastructureHost
                                        host.DeviceID = dr(0).ToString
                                        host.vmInfrastructureID = dr(1).ToString
                                        host.vmInstanceUUID = dr(2).ToString
                                        If Not IsDBNull(dr(3)) Then
                                            host.PowerState = (dr(3).ToString)
                                        Else
                                            host.PowerState = ""
                                        End If
                                        If Not IsDBNull(dr(4)) Then
                                            host.HostState = dr(4).ToString
                                        Else
                                            host.HostState = ""
                                        End If
                                        If Not IsDBNull(dr(5)) Then
                                            host.HostVersion = CType(dr(5), String)
                                        Else
                                            host.HostVersion = ""
                                        End If
                                        If Not IsDBNull(dr(6)) Then
                                            host.Hostname = CType(dr(6), String)
                                        Else
                                            host.Hostname = ""
                                        End If
                                        If Not IsDBNull(dr(7)) Then
                                            host.IPAddress = CType(dr(7), String)
                                        Else
                                            host.IPAddress = ""
                                        End If
                                        If Not IsDBNull(dr(8)) Then
                                            host.ProductName = dr(8).ToString
                                        Else
                                            host.ProductName = ""
                                        End If
                                        If Not IsDBNull(dr(9)) Then
                                            host.ProductVersion = dr(9).ToString
                                        Else
                                            host.ProductVersion = ""
                                        End If
                                        If Not IsDBNull(dr(10)) Then
                                            host.ProductBuild = dr(10).ToString
                                        Else
                                            host.ProductBuild = ""
                                        End If

                                        If Not IsDBNull(dr(11)) Then
                                            host.CPUCount = CType(dr(11), Integer)
                                        Else
                                            host.CPUCount = 0
                                        End If
                                        If Not IsDBNull(dr(12)) Then
                                            host.CPUCores = CType(dr(12), Integer)
                                        Else
                                            host.CPUCores = 0
                                        End If
                                        If Not IsDBNull(dr(13)) Then
                                            host.CPUMhz = CType(dr(13), Integer)
                                        Else
                                            host.CPUMhz = 0
                                        End If
                                        ' Returning inside For Each ends the loop after the first
                                        ' row; leaving the Using blocks still disposes the
                                        ' adapter, command and connection.
                                        Return host
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    ' Reached when the query returned no rows, that is, no host has this DeviceID.
                    Return Nothing
                Catch ex As Exception
                    ' Every failure, including a conversion error in the mapping above, becomes a
                    ' LogDBError event and Nothing. Nothing alone does not tell the caller whether
                    ' the host is missing or the read failed.
                    RaiseEvent LogDBError("vmgetInfrastructureHostByDeviceID : reading data failed ", ex.ToString())
                    Return Nothing
                Finally
                    ' Runs after the return value is chosen and only drops the local reference.
                    ds = Nothing
                End Try
            End If

            ' Mirrors the MSSQL branch with the MySQL client classes; only its error handler
            ' differs.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim SQLCommand As String = "Select DeviceID, vmInfrastructureID, vmInstanceUUID, PowerState, HostState, HostVersion, Hostname, IPAddress, ProductName, ProductVersion, ProductBuild, CPUCount, CPUCores, CPUMhz from vmInfrastructureHost where DeviceID = @DeviceID"
                Try
                    Using SQLconn As New MySqlConnection(mConnectionsString)
                        SQLconn.Open()
                        Using SQLcmd As New MySqlCommand(SQLCommand, SQLconn)
                            SQLcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using da As New MySqlDataAdapter
                                da.SelectCommand = SQLcmd
                                da.Fill(ds)
                                If Not IsNothing(ds.Tables(0).Rows) Then
                                    ' Same column-by-position mapping as the MSSQL branch above;
                                    ' keep both in step with the SELECT column list.
                                    For Each dr As DataRow In ds.Tables(0).Rows
                                        Dim host As New PelbeVel.vmInfrastructureHost
                                        host.DeviceID = dr(0).ToString
                                        host.vmInfrastructureID = dr(1).ToString
                                        host.vmInstanceUUID = dr(2).ToString
                                        If Not IsDBNull(dr(3)) Then
                                            host.PowerState = (dr(3).ToString)
                                        Else
                                            host.PowerState = ""
                                        End If
                                        If Not IsDBNull(dr(4)) Then
                                            host.HostState = dr(4).ToString
                                        Else
                                            host.HostState = ""
                                        End If
                                        If Not IsDBNull(dr(5)) Then
                                            host.HostVersion = CType(dr(5), String)
                                        Else
                                            host.HostVersion = ""
                                        End If
                                        If Not IsDBNull(dr(6)) Then
                                            host.Hostname = CType(dr(6), String)
                                        Else
                                            host.Hostname = ""
                                        End If
                                        If Not IsDBNull(dr(7)) Then
                                            host.IPAddress = CType(dr(7), String)
                                        Else
                                            host.IPAddress = ""
                                        End If
                                        If Not IsDBNull(dr(8)) Then
                                            host.ProductName = dr(8).ToString
                                        Else
                                            host.ProductName = ""
                                        End If
                                        If Not IsDBNull(dr(9)) Then
                                            host.ProductVersion = dr(9).ToString
                                        Else
                                            host.ProductVersion = ""
                                        End If
                                        If Not IsDBNull(dr(10)) Then
                                            host.ProductBuild = dr(10).ToString
                                        Else
                                            host.ProductBuild = ""
                                        End If

                                        If Not IsDBNull(dr(11)) Then
                                            host.CPUCount = CType(dr(11), Integer)
                                        Else
                                            host.CPUCount = 0
                                        End If
                                        If Not IsDBNull(dr(12)) Then
                                            host.CPUCores = CType(dr(12), Integer)
                                        Else
                                            host.CPUCores = 0
                                        End If
                                        If Not IsDBNull(dr(13)) Then
                                            host.CPUMhz = CType(dr(13), Integer)
                                        Else
                                            host.CPUMhz = 0
                                        End If
                                        ' Same first-row rule as the MSSQL branch: the first row
                                        ' wins and the loop ends.
                                        Return host
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    ' No row matched the DeviceID.
                    Return Nothing
                Catch ex As Exception
                    If Me.DebugDBClass = True Then
                        ' Only ex.Message is logged, and only in debug mode. Without DebugDBClass,
                        ' a MySQL failure here looks the same to the caller as a missing host.
                        RaiseEvent LogDBError("vmgetInfrastructureHostByDeviceID", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If

            ' Neither MSSQL nor MYSQL is configured, so no lookup is done.
            Return Nothing
        Catch ex As Exception
            ' Exceptions outside the inner Try blocks are swallowed here without an event.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts one host row and returns True when the insert command completes without an
    ''' exception. It returns False for a Nothing host, an empty vmInstanceUUID, a UUID for which
    ''' the mapping check returns True, or any caught failure. A database type other than MSSQL or
    ''' MYSQL falls through to the end and yields False, the Boolean default.
    ''' </summary>
    Public Function vmAddInfrastructureHost(ByVal vmHostDevice As PelbeVel.vmInfrastructureHost) As Boolean
        ' Holds the INSERT text for whichever branch runs.
        Dim sqlcmdstring As String
        Try
            If IsNothing(vmHostDevice) = True Then Return False
            ' The instance UUID is what the existence check uses, so a host without one is refused
            ' before any database work.
            If String.IsNullOrEmpty(vmHostDevice.vmInstanceUUID) = True Then Return False
            ' The check runs as its own call before the insert and receives the UUID as given,
            ' while the insert below stores it lower-cased.
            If Me.vmcheckIfInfrastructureHostIsMappedByInstanceUUID(vmHostDevice.vmInstanceUUID) = True Then Return False
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The column list and VALUES list name the same fourteen parameters. Values bind
                ' by name, so the AddWithValue calls need not follow this order, which puts
                ' HostState before PowerState, unlike the SELECTs.
                sqlcmdstring = "INSERT INTO vmInfrastructureHost (DeviceID, vmInfrastructureID, vmInstanceUUID, HostState, PowerState, Hostname, HostVersion, IPAddress, ProductName, ProductVersion, ProductBuild, CPUCount, CPUCores, CPUMhz) VALUES (@DeviceID, @vmInfrastructureID, @vmInstanceUUID, @HostState, @PowerState, @Hostname, @HostVersion, @IPAddress, @ProductName, @ProductVersion, @ProductBuild, @CPUCount, @CPUCores, @CPUMhz)"
                ' Both IDs are stored lower-cased; for example an instance UUID "4C4C-ABCD" is
                ' written as "4c4c-abcd", while the read methods pass their arguments unchanged. A
                ' Nothing vmInfrastructureID throws here, and the outer Catch turns that into
                ' False.
                Dim infrastructureID As String = vmHostDevice.vmInfrastructureID.ToLowerInvariant()
                Dim instanceUUID As String = vmHostDevice.vmInstanceUUID.ToLowerInvariant()

                Try
                    Using SQLconn As New System.Data.SqlClient.SqlConnection(mConnectionsString)
                        SQLconn.Open()
                        Using SQLcmd As New System.Data.SqlClient.SqlCommand()
                            SQLcmd.Connection = SQLconn
                            SQLcmd.CommandText = sqlcmdstring
                            ' Text properties that are Nothing are written as empty strings. The
                            ' readers return "" for NULL columns, so a round trip through the
                            ' table never gives back Nothing for these fields.
                            SQLcmd.Parameters.AddWithValue("@DeviceID", If(vmHostDevice.DeviceID, ""))
                            SQLcmd.Parameters.AddWithValue("@vmInfrastructureID", infrastructureID)
                            SQLcmd.Parameters.AddWithValue("@vmInstanceUUID", instanceUUID)
                            SQLcmd.Parameters.AddWithValue("@HostState", If(vmHostDevice.HostState, ""))
                            SQLcmd.Parameters.AddWithValue("@PowerState", If(vmHostDevice.PowerState, ""))
                            SQLcmd.Parameters.AddWithValue("@Hostname", If(vmHostDevice.Hostname, ""))
                            SQLcmd.Parameters.AddWithValue("@HostVersion", If(vmHostDevice.HostVersion, ""))
                            SQLcmd.Parameters.AddWithValue("@IPAddress", If(vmHostDevice.IPAddress, ""))
                            SQLcmd.Parameters.AddWithValue("@ProductName", If(vmHostDevice.ProductName, ""))
                            SQLcmd.Parameters.AddWithValue("@ProductVersion", If(vmHostDevice.ProductVersion, ""))
                            SQLcmd.Parameters.AddWithValue("@ProductBuild", If(vmHostDevice.ProductBuild, ""))
                            ' The CPU values are bound as they are, without the null coalescing
                            ' applied to the text fields.
                            SQLcmd.Parameters.AddWithValue("@CPUCount", vmHostDevice.CPUCount)
                            SQLcmd.Parameters.AddWithValue("@CPUCores", vmHostDevice.CPUCores)
                            SQLcmd.Parameters.AddWithValue("@CPUMhz", vmHostDevice.CPUMhz)
                            ' The affected-row count returned here is discarded; getting past this
                            ' call without an exception is what counts as success.
                            SQLcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    ' Reached after the Using blocks have closed the command and the connection.
                    Return True
                Catch ex As Exception
                    ' Only ex.Message is reported, without the stack trace that the readers' MSSQL
                    ' handlers include.
                    RaiseEvent LogDBError("vmAddInfrastructureHost : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' Same insert through MySqlClient. The MSSQL branch always returns, so this runs only
            ' when the type is MYSQL.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                sqlcmdstring = "INSERT INTO vmInfrastructureHost (DeviceID, vmInfrastructureID, vmInstanceUUID, HostState, PowerState, Hostname, HostVersion, IPAddress, ProductName, ProductVersion, ProductBuild, CPUCount, CPUCores, CPUMhz) VALUES (@DeviceID, @vmInfrastructureID, @vmInstanceUUID, @HostState, @PowerState, @Hostname, @HostVersion, @IPAddress, @ProductName, @ProductVersion, @ProductBuild, @CPUCount, @CPUCores, @CPUMhz)"
                ' Same lower-casing rule as the MSSQL branch, with the same exception when
                ' vmInfrastructureID is Nothing.
                Dim infrastructureID As String = vmHostDevice.vmInfrastructureID.ToLowerInvariant()
                Dim instanceUUID As String = vmHostDevice.vmInstanceUUID.ToLowerInvariant()

                Try
                    Using SQLconn As New MySqlConnection(mConnectionsString)
                        SQLconn.Open()
                        Using SQLcmd As New MySqlCommand()
                            SQLcmd.Connection = SQLconn
                            SQLcmd.CommandText = sqlcmdstring
                            SQLcmd.Parameters.AddWithValue("@DeviceID", If(vmHostDevice.DeviceID, ""))
                            SQLcmd.Parameters.AddWithValue("@vmInfrastructureID", infrastructureID)
                            SQLcmd.Parameters.AddWithValue("@vmInstanceUUID", instanceUUID)
                            SQLcmd.Parameters.AddWithValue("@HostState", If(vmHostDevice.HostState, ""))
                            SQLcmd.Parameters.AddWithValue("@PowerState", If(vmHostDevice.PowerState, ""))
                            SQLcmd.Parameters.AddWithValue("@Hostname", If(vmHostDevice.Hostname, ""))
                            SQLcmd.Parameters.AddWithValue("@HostVersion", If(vmHostDevice.HostVersion, ""))
                            SQLcmd.Parameters.AddWithValue("@IPAddress", If(vmHostDevice.IPAddress, ""))
                            SQLcmd.Parameters.AddWithValue("@ProductName", If(vmHostDevice.ProductName, ""))
                            SQLcmd.Parameters.AddWithValue("@ProductVersion", If(vmHostDevice.ProductVersion, ""))
                            SQLcmd.Parameters.AddWithValue("@ProductBuild", If(vmHostDevice.ProductBuild, ""))
                            SQLcmd.Parameters.AddWithValue("@CPUCount", vmHostDevice.CPUCount)
                            SQLcmd.Parameters.AddWithValue("@CPUCores", vmHostDevice.CPUCores)
                            SQLcmd.Parameters.AddWithValue("@CPUMhz", vmHostDevice.CPUMhz)
                            ' As in the MSSQL branch, the row count is not checked.
                            SQLcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' This MySQL handler reports whether or not DebugDBClass is set, unlike the
                    ' MySQL handlers in the two readers.
                    RaiseEvent LogDBError("vmAddInfrastructureHost : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If

        Catch ex As Exception
            ' Reached for exceptions outside the inner Try blocks, such as the lower-casing above
            ' or one raised by the existence check; these are reported only in debug mode, and the
            ' caller gets False either way.
            If Me.DebugDBClass = True Then
                RaiseEvent LogDBError("vmAddInfrastructureHost ", ex.Message)
            End If
            Return False
        End Try
    End Function

#End Region




End Class
