' Stores and reads LLDP neighbour details for a device's interfaces, and records interface VLAN
' assignments, in SQL Server or MySQL depending on mDBDatabaseType. Each public method checks its
' inputs and picks the SQL Server or MySQL branch. It then opens its own connection from
' mConnectionsString, runs one parameterized statement and disposes everything through Using
' blocks, so calls share no connection state. Writes flatten the remote management addresses into
' one comma-separated column and store the discovery time as a number from
' mdSyslogFunctions.DateTimeToUtc. The readers split and trim that column and pass the stored
' number to mdSyslogFunctions.UTCtoDateTime. Failures become a False or Nothing return, and some
' are also raised through LogDBError.
Imports Microsoft.VisualBasic
Imports pelbeVel
Imports pelbeVel.mdGeneral
Imports pelbeVel.mdDatabaseProcedures
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Data.Common
Imports mdInterface

Partial Public Class LogDB
    Implements LogDbClass


    'Declare variables


    Public Function Update_LLDP_Interface(ByVal LLDP_Interface As pelbeVel.SNMP_LLDP_Interface) As Boolean
        ' Updates the existing LLDP_Interfaces row, keyed by device ID, local ifIndex and remote
        ' local port number, with the neighbour details in LLDP_Interface. It never inserts. It
        ' returns True once the statement runs, even when no row matched, because the affected-row
        ' count from ExecuteNonQuery is discarded. It returns False for a null object, an empty
        ' DeviceID or a database error. It also returns False when the database type is neither
        ' MSSQL nor MYSQL, because execution then reaches End Function without a Return and Visual
        ' Basic yields the default False.
        Dim RemoteManagementAddressString As String = ""
        Dim RemoteManagementAddressList As New List(Of String)
        ' Holds the numeric form of the discovery time that is written to the discoverTime column.
        ' The readers treat a stored value of zero or less as carrying no time.
        Dim _discoverTime As Long
        Try

            ' DeviceID is part of the WHERE key, so without it no row could be addressed. Both
            ' guards return before any connection is opened.
            If IsNothing(LLDP_Interface) Then
                Return False
            End If
            If String.IsNullOrEmpty(LLDP_Interface.DeviceID) Then
                Return False
            End If
            ' The conversion is always called with DatabaseType.MSSQL, whichever database is
            ' configured, so both branches below write the same numeric form.
            _discoverTime = mdSyslogFunctions.DateTimeToUtc(LLDP_Interface.discoverTime, pelbeVel.DatabaseType.MSSQL)
            If IsNothing(LLDP_Interface.RemoteManagementAddress) = False Then
                For Each MAddr As String In LLDP_Interface.RemoteManagementAddress
                    RemoteManagementAddressList.Add(MAddr)
                Next
                If RemoteManagementAddressList.Count > 0 Then
                    RemoteManagementAddressString = String.Join(", ", RemoteManagementAddressList.ToArray)
                End If

            Else
                RemoteManagementAddressString = ""
            End If

            ' Only one branch runs per call, and each branch returns from inside its own Try. A
            ' database failure is therefore always raised through LogDBError, whatever the
            ' DebugDBClass setting. The outer Catch only sees errors from the preparation steps
            ' above.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' ROWLOCK asks SQL Server to take row-level locks for this update. Apart from that
                ' hint, the MySQL statement below is the same text.
                Dim cmdStr As String = "Update LLDP_Interfaces with (ROWLOCK) set PortDescription = @PortDescription , DeviceSystem = @DeviceSystem, ChassisID = @ChassisID, ManagementAddress = @ManagementAddress, discoverTime = @discoverTime, Hostname = @Hostname where deviceid = @DeviceID and ifindex = @IfIndex and portindex = @PortIndex"
                Try
                    ' Each call opens and disposes its own connection. With ADO.NET connection
                    ' pooling, the physical connection is normally reused between calls.
                    Using SQLConn As New SqlClient.SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLComm As New SqlClient.SqlCommand
                            SQLComm.Connection = SQLConn
                            SQLComm.CommandText = cmdStr
                            ' Null text properties are sent as empty strings rather than NULL, so
                            ' after an update these columns hold "" instead of NULL. The readers
                            ' map both to "" in any case.
                            SQLComm.Parameters.AddWithValue("@PortDescription", If(LLDP_Interface.RemotePortDescription, ""))
                            SQLComm.Parameters.AddWithValue("@DeviceSystem", If(LLDP_Interface.RemoteSystem, ""))
                            SQLComm.Parameters.AddWithValue("@ChassisID", If(LLDP_Interface.RemoteChassisID, ""))
                            SQLComm.Parameters.AddWithValue("@ManagementAddress", RemoteManagementAddressString)
                            SQLComm.Parameters.AddWithValue("@discoverTime", _discoverTime)
                            SQLComm.Parameters.AddWithValue("@Hostname", If(LLDP_Interface.RemoteHostname, ""))
                            ' These three parameters form the row key. AddWithValue infers each
                            ' SQL type from the .NET value, so the index parameters take the
                            ' numeric types of the LocalIfIndex and RemoteLocalPortNum properties.
                            SQLComm.Parameters.AddWithValue("@DeviceID", LLDP_Interface.DeviceID)
                            SQLComm.Parameters.AddWithValue("@IfIndex", LLDP_Interface.LocalIfIndex)
                            SQLComm.Parameters.AddWithValue("@PortIndex", LLDP_Interface.RemoteLocalPortNum)
                            SQLComm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Update_LLDP_Interface : Writing Data failed ", ex.Message)
                    Return False
                End Try
            End If

            ' Runs the same update through MySqlConnection and MySqlCommand, with the same
            ' @-prefixed parameter names. Any change to the column list or key must be made in
            ' both branches.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim cmdStr As String = "Update LLDP_Interfaces set PortDescription = @PortDescription , DeviceSystem = @DeviceSystem, ChassisID = @ChassisID, ManagementAddress = @ManagementAddress, discoverTime = @discoverTime, Hostname = @Hostname where deviceid = @DeviceID and ifindex = @IfIndex and portindex = @PortIndex"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLComm As New MySqlCommand
                            SQLComm.Connection = SQLConn
                            SQLComm.CommandText = cmdStr
                            SQLComm.Parameters.AddWithValue("@PortDescription", If(LLDP_Interface.RemotePortDescription, ""))
                            SQLComm.Parameters.AddWithValue("@DeviceSystem", If(LLDP_Interface.RemoteSystem, ""))
                            SQLComm.Parameters.AddWithValue("@ChassisID", If(LLDP_Interface.RemoteChassisID, ""))
                            SQLComm.Parameters.AddWithValue("@ManagementAddress", RemoteManagementAddressString)
                            SQLComm.Parameters.AddWithValue("@discoverTime", _discoverTime)
                            SQLComm.Parameters.AddWithValue("@Hostname", If(LLDP_Interface.RemoteHostname, ""))
                            SQLComm.Parameters.AddWithValue("@DeviceID", LLDP_Interface.DeviceID)
                            SQLComm.Parameters.AddWithValue("@IfIndex", LLDP_Interface.LocalIfIndex)
                            SQLComm.Parameters.AddWithValue("@PortIndex", LLDP_Interface.RemoteLocalPortNum)
                            SQLComm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("Update_LLDP_Interface : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Reached only for failures outside the branch Try blocks, such as in the address copy
            ' or the time conversion. These are raised only when DebugDBClass is True and are
            ' otherwise swallowed.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("Update_LLDP_Interface ", ex.Message)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Get LLDP Interface By DeviceID and Ifindex
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="IfIndex"></param>
    ''' <returns></returns>
    Public Function Get_LLDP_Interface_ByDeviceIDAndIfindex(ByVal DeviceID As String, ByVal IfIndex As Integer) As pelbeVel.SNMP_LLDP_Interface
        ' Returns the first LLDP_Interfaces row for this device and local ifIndex as a new
        ' SNMP_LLDP_Interface. It returns Nothing when the inputs are rejected, no row matches,
        ' the query fails, or the database type is neither MSSQL nor MYSQL. Several rows can share
        ' the pair with different port numbers, and the query has no ORDER BY, so which one comes
        ' first depends on the database.
        Dim dSet As New DataSet
        Try
            If String.IsNullOrEmpty(DeviceID) Then
                Return Nothing
            End If
            ' An ifIndex of 0 is treated as not set and returns Nothing before any query runs.
            ' Negative values are passed through to the query.
            If IfIndex = 0 Then
                Return Nothing
            End If
            Dim cmdStr As String
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' NOLOCK lets SQL Server read without waiting on row locks, so the read can see
                ' uncommitted changes. The row(0) to row(8) reads below depend on the column
                ' positions in this SELECT list. Reordering the list means changing every index in
                ' both branches.
                cmdStr = "Select DeviceID, IfIndex, PortIndex, PortDescription, DeviceSystem, ChassisID, ManagementAddress, discoverTime, Hostname from LLDP_Interfaces with (NOLOCK) where " &
               "DeviceID = @DeviceID and Ifindex = @IfIndex"
                Try
                    Using SQLConn As New SqlClient.SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLComm As New SqlClient.SqlCommand(cmdStr, SQLConn)
                            SQLComm.Parameters.AddWithValue("@DeviceID", DeviceID)
                            SQLComm.Parameters.AddWithValue("@IfIndex", IfIndex)
                            Using SQLAdapt As New SqlClient.SqlDataAdapter
                                SQLAdapt.SelectCommand = SQLComm
                                ' Fill creates the result table even when no rows match. In that
                                ' case the loop body never runs and execution reaches the Return
                                ' Nothing after the Using blocks.
                                SQLAdapt.Fill(dSet)
                                If IsNothing(dSet.Tables(0)) = False Then
                                    For Each row As DataRow In dSet.Tables(0).Rows
                                        If IsNothing(row) = False Then
                                            ' IfIndex and PortIndex are converted implicitly from
                                            ' the row with no DBNull check. A NULL in either
                                            ' column fails the conversion, lands in the Catch and
                                            ' gives Nothing. Every other column is checked
                                            ' separately and defaults to "" when NULL.
                                            Dim retLLDP_Interface As New pelbeVel.SNMP_LLDP_Interface With {
                                                    .DeviceID = row(0).ToString,
                                                    .LocalIfIndex = row(1),
                                                    .RemoteLocalPortNum = row(2)
                                                    }
                                            With retLLDP_Interface
                                                If IsDBNull(row(3)) = False Then
                                                    .RemotePortDescription = row(3).ToString
                                                Else
                                                    .RemotePortDescription = ""
                                                End If
                                                If IsDBNull(row(4)) = False Then
                                                    .RemoteSystem = row(4).ToString
                                                Else
                                                    .RemoteSystem = ""
                                                End If
                                                If IsDBNull(row(5)) = False Then
                                                    .RemoteChassisID = row(5).ToString
                                                Else
                                                    .RemoteChassisID = ""
                                                End If
                                                If IsDBNull(row(6)) = False Then
                                                    .RemoteManagementAddress.AddRange(row(6).ToString.Split(",").Select(Function(s) s.Trim()).ToList)
                                                Else
                                                    .RemoteManagementAddress.Clear()
                                                End If
                                                ' The stored number is converted only when it is
                                                ' greater than zero. Zero or a negative value leaves
                                                ' discoverTime at whatever the new object was
                                                ' constructed with. A NULL column sets Date.MinValue
                                                ' explicitly, so the two empty cases need not give
                                                ' the same value.
                                                If IsDBNull(row(7)) = False Then
                                                    Dim _DiscUTCTime As Long = row(7)
                                                    If _DiscUTCTime > 0 Then
                                                        .discoverTime = mdSyslogFunctions.UTCtoDateTime(_DiscUTCTime)
                                                    End If
                                                Else
                                                    .discoverTime = Date.MinValue
                                                End If
                                                If IsDBNull(row(8)) = False Then
                                                    .RemoteHostname = row(8).ToString
                                                Else
                                                    .RemoteHostname = ""
                                                End If
                                            End With
                                            ' Returning inside the loop stops after the first row.
                                            ' The Using blocks still dispose the adapter, command
                                            ' and connection on the way out, and Finally clears
                                            ' dSet.
                                            Return retLLDP_Interface
                                        End If
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    ' Reached when the query returned no rows.
                    Return Nothing
                Catch ex As Exception
                    ' The SQL Server branch always raises with the full exception text. The MySQL
                    ' branch raises with the message only.
                    RaiseEvent LogDBError("Get_LLDP_Interface_ByDeviceIDAndIfindex : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Drops the local reference to the DataSet. The returned object holds only
                    ' values copied out of the row.
                    dSet = Nothing
                End Try
            End If
            ' The MySQL branch runs the same query without the NOLOCK hint and maps rows
            ' identically, so any mapping change must be repeated here.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                cmdStr = "Select DeviceID, IfIndex, PortIndex, PortDescription, DeviceSystem, ChassisID, ManagementAddress, discoverTime, Hostname from LLDP_Interfaces where " &
               "DeviceID = @DeviceID and Ifindex = @IfIndex"
                Try
                    Using SQLConn As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLComm As New MySql.Data.MySqlClient.MySqlCommand(cmdStr, SQLConn)
                            SQLComm.Parameters.AddWithValue("@DeviceID", DeviceID)
                            SQLComm.Parameters.AddWithValue("@IfIndex", IfIndex)
                            Using SQLAdapt As New MySqlDataAdapter
                                SQLAdapt.SelectCommand = SQLComm
                                SQLAdapt.Fill(dSet)
                                If IsNothing(dSet.Tables(0)) = False Then
                                    For Each row As DataRow In dSet.Tables(0).Rows
                                        If IsNothing(row) = False Then
                                            Dim retLLDP_Interface As New pelbeVel.SNMP_LLDP_Interface With {
                                                    .DeviceID = row(0).ToString,
                                                    .LocalIfIndex = row(1),
                                                    .RemoteLocalPortNum = row(2)
                                                    }
                                            With retLLDP_Interface
                                                If IsDBNull(row(3)) = False Then
                                                    .RemotePortDescription = row(3).ToString
                                                Else
                                                    .RemotePortDescription = ""
                                                End If
                                                If IsDBNull(row(4)) = False Then
                                                    .RemoteSystem = row(4).ToString
                                                Else
                                                    .RemoteSystem = ""
                                                End If
                                                If IsDBNull(row(5)) = False Then
                                                    .RemoteChassisID = row(5).ToString
                                                Else
                                                    .RemoteChassisID = ""
                                                End If
                                                If IsDBNull(row(6)) = False Then
                                                    .RemoteManagementAddress.AddRange(row(6).ToString.Split(",").Select(Function(s) s.Trim()).ToList)
                                                Else
                                                    .RemoteManagementAddress.Clear()
                                                End If
                                                If IsDBNull(row(7)) = False Then
                                                    Dim _DiscUTCTime As Long = row(7)
                                                    If _DiscUTCTime > 0 Then
                                                        .discoverTime = mdSyslogFunctions.UTCtoDateTime(_DiscUTCTime)
                                                    End If
                                                Else
                                                    .discoverTime = Date.MinValue
                                                End If
                                                If IsDBNull(row(8)) = False Then
                                                    .RemoteHostname = row(8).ToString
                                                Else
                                                    .RemoteHostname = ""
                                                End If
                                            End With
                                            Return retLLDP_Interface
                                        End If
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return Nothing
                Catch ex As Exception
                    RaiseEvent LogDBError("Get_LLDP_Interface_ByDeviceIDAndIfindex", ex.Message)
                    Return Nothing
                End Try
            End If
            ' Reached when mDBDatabaseType is neither MSSQL nor MYSQL.
            Return Nothing
        Catch ex As Exception
            ' Errors outside the branch Try blocks return Nothing without raising LogDBError.
            Return Nothing
        Finally
            dSet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every LLDP_Interfaces row for the device as a list, mapped the same way as
    ''' Get_LLDP_Interface_ByDeviceIDAndIfindex, in whatever order the database returns them. The
    ''' two empty outcomes differ. A device with no rows gives an empty list. An empty DeviceID, a
    ''' failed query or an unknown database type gives Nothing. Callers therefore have to check for
    ''' Nothing before iterating.
    ''' </summary>
    Public Function Get_LLDP_Interfaces_ByDeviceIDAsList(ByVal DeviceID As String) As List(Of pelbeVel.SNMP_LLDP_Interface)
        Dim dSet As New DataSet
        Dim RetList As New List(Of pelbeVel.SNMP_LLDP_Interface)
        Try
            If String.IsNullOrEmpty(DeviceID) Then
                Return Nothing
            End If
            Dim cmdStr As String
            If mDBDatabaseType = DatabaseType.MSSQL Then
                cmdStr = "Select DeviceID, IfIndex, PortIndex, PortDescription, DeviceSystem, ChassisID, ManagementAddress, discoverTime, Hostname from LLDP_Interfaces with (NOLOCK) where " &
               "DeviceID = @DeviceID"
                Try
                    Using SQLConn As New SqlClient.SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLComm As New SqlClient.SqlCommand(cmdStr, SQLConn)
                            SQLComm.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using SQLAdapt As New SqlClient.SqlDataAdapter
                                SQLAdapt.SelectCommand = SQLComm
                                SQLAdapt.Fill(dSet)
                                If IsNothing(dSet.Tables(0)) = False Then
                                    For Each row As DataRow In dSet.Tables(0).Rows
                                        If IsNothing(row) = False Then
                                            Dim retLLDP_Interface As New pelbeVel.SNMP_LLDP_Interface With {
                                                    .DeviceID = row(0).ToString,
                                                    .LocalIfIndex = row(1),
                                                    .RemoteLocalPortNum = row(2)
                                                    }
                                            With retLLDP_Interface
                                                If IsDBNull(row(3)) = False Then
                                                    .RemotePortDescription = row(3).ToString
                                                Else
                                                    .RemotePortDescription = ""
                                                End If
                                                If IsDBNull(row(4)) = False Then
                                                    .RemoteSystem = row(4).ToString
                                                Else
                                                    .RemoteSystem = ""
                                                End If
                                                If IsDBNull(row(5)) = False Then
                                                    .RemoteChassisID = row(5).ToString
                                                Else
                                                    .RemoteChassisID = ""
                                                End If
                                                ' This branch reads discoverTime before the
                                                ' management addresses, while the MySQL branch reads
                                                ' them the other way round. The two blocks set
                                                ' different properties, so the order has no effect
                                                ' on the result.
                                                If IsDBNull(row(7)) = False Then
                                                    Dim _DiscUTCTime As Long = row(7)
                                                    If _DiscUTCTime > 0 Then
                                                        .discoverTime = mdSyslogFunctions.UTCtoDateTime(_DiscUTCTime)
                                                    End If
                                                Else
                                                    .discoverTime = Date.MinValue
                                                End If
                                                If IsDBNull(row(6)) = False Then
                                                    .RemoteManagementAddress.AddRange(row(6).ToString.Split(",").Select(Function(s) s.Trim()).ToList)
                                                Else
                                                    .RemoteManagementAddress.Clear()
                                                End If
                                                If IsDBNull(row(8)) = False Then
                                                    .RemoteHostname = row(8).ToString
                                                Else
                                                    .RemoteHostname = ""
                                                End If
                                            End With
                                            RetList.Add(retLLDP_Interface)
                                        End If
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    ' Reached after all rows are mapped. Zero rows gives an empty list here, not
                    ' Nothing.
                    Return RetList
                Catch ex As Exception
                    ' Failures in this SQL Server branch are always raised, and they carry the
                    ' full exception text.
                    RaiseEvent LogDBError("Get_LLDP_Interface_ByDeviceIDAndIfindex : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    dSet = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then
                cmdStr = "Select DeviceID, IfIndex, PortIndex, PortDescription, DeviceSystem, ChassisID, ManagementAddress, discoverTime, Hostname from LLDP_Interfaces where " &
               "DeviceID = @DeviceID"
                Try
                    Using SQLConn As New MySql.Data.MySqlClient.MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLComm As New MySql.Data.MySqlClient.MySqlCommand(cmdStr, SQLConn)
                            SQLComm.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using SQLAdapt As New MySqlDataAdapter
                                SQLAdapt.SelectCommand = SQLComm
                                SQLAdapt.Fill(dSet)
                                If IsNothing(dSet.Tables(0)) = False Then
                                    For Each row As DataRow In dSet.Tables(0).Rows
                                        If IsNothing(row) = False Then
                                            Dim retLLDP_Interface As New pelbeVel.SNMP_LLDP_Interface With {
                                                    .DeviceID = row(0).ToString,
                                                    .LocalIfIndex = row(1),
                                                    .RemoteLocalPortNum = row(2)
                                                    }
                                            With retLLDP_Interface
                                                If IsDBNull(row(3)) = False Then
                                                    .RemotePortDescription = row(3).ToString
                                                Else
                                                    .RemotePortDescription = ""
                                                End If
                                                If IsDBNull(row(4)) = False Then
                                                    .RemoteSystem = row(4).ToString
                                                Else
                                                    .RemoteSystem = ""
                                                End If
                                                If IsDBNull(row(5)) = False Then
                                                    .RemoteChassisID = row(5).ToString
                                                Else
                                                    .RemoteChassisID = ""
                                                End If
                                                If IsDBNull(row(6)) = False Then
                                                    .RemoteManagementAddress.AddRange(row(6).ToString.Split(",").Select(Function(s) s.Trim()).ToList)
                                                Else
                                                    .RemoteManagementAddress.Clear()
                                                End If
                                                If IsDBNull(row(7)) = False Then
                                                    Dim _DiscUTCTime As Long = row(7)
                                                    If _DiscUTCTime > 0 Then
                                                        .discoverTime = mdSyslogFunctions.UTCtoDateTime(_DiscUTCTime)
                                                    End If
                                                Else
                                                    .discoverTime = Date.MinValue
                                                End If

                                                If IsDBNull(row(8)) = False Then
                                                    .RemoteHostname = row(8).ToString
                                                Else
                                                    .RemoteHostname = ""
                                                End If
                                            End With
                                            RetList.Add(retLLDP_Interface)
                                        End If
                                    Next
                                Else
                                    Return Nothing
                                End If
                            End Using
                        End Using
                    End Using
                    Return RetList
                Catch ex As Exception
                    ' MySQL failures in the list query are raised only when DebugDBClass is True.
                    ' The SQL Server branch above always raises.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("Get_LLDP_Interface_ByDeviceIDAndIfindex", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            dSet = Nothing
            ' Clearing RetList does not affect the caller. The Return statement has already taken
            ' the list reference before Finally runs, so the caller still receives the filled
            ' list.
            RetList = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Add SNMP Interface / VLAN configuration
    ''' </summary>
    ''' <param name="DeviceID"></param>
    ''' <param name="IfIndex"></param>
    ''' <param name="Vlan"></param>
    ''' <param name="VLANType"></param>
    ''' <returns></returns>
    Public Function AddSNMPInterfaceVLANConfiguration(ByVal DeviceID As String, ByVal IfIndex As Integer, ByVal Vlan As Long, ByVal VLANType As pelbeVel.Interface_TrunkState) As Boolean
        ' Inserts one SNMPInterfaceVLAN row per call without checking for an existing one. A
        ' repeated call inserts a second row unless a table constraint rejects it, in which case
        ' the Catch returns False. IfIndex and Vlan are written as given, with no range checks.
        ' The method returns True after the insert, and False on a database error or an unknown
        ' database type.
        Try
            Dim cmdStr As String
            Dim _SendVLanType As Integer
            ' The trunk state is stored as a number: Trunk is 2, Access is 1 and any other value
            ' is 0. Code that reads VlanType back must use the same mapping. A new
            ' Interface_TrunkState member is stored as 0 until a Case is added for it here.
            Select Case VLANType
                Case Is = Interface_TrunkState.Trunk
                    _SendVLanType = 2
                Case Is = Interface_TrunkState.Access
                    _SendVLanType = 1
                Case Else
                    _SendVLanType = 0
            End Select
            If mDBDatabaseType = DatabaseType.MSSQL Then
                cmdStr = "INSERT INTO SNMPInterfaceVLAN (DeviceID, IfIndex, Vlan, VlanType) VALUES (@DeviceID, @IfIndex, @Vlan, @VlanType)"
                Try
                    Using SQLConn As New SqlClient.SqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLComm As New SqlClient.SqlCommand
                            SQLComm.Connection = SQLConn
                            SQLComm.CommandText = cmdStr
                            ' A null DeviceID is stored as an empty string rather than rejected.
                            ' The LLDP methods above, by contrast, refuse an empty DeviceID.
                            SQLComm.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            SQLComm.Parameters.AddWithValue("@IfIndex", IfIndex)
                            SQLComm.Parameters.AddWithValue("@Vlan", Vlan)
                            SQLComm.Parameters.AddWithValue("@VlanType", _SendVLanType)
                            ' A failure such as a constraint violation is thrown here and caught
                            ' just below. It is always raised through LogDBError, whatever the
                            ' DebugDBClass setting.
                            SQLComm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("AddSNMPInterfaceVLANConfiguration : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
            ' Runs the same insert on MySQL with the same parameters. When mDBDatabaseType matches
            ' neither branch, execution leaves the Try and reaches End Function without a Return,
            ' so Visual Basic returns False.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                cmdStr = "INSERT INTO SNMPInterfaceVLAN (DeviceID, IfIndex, Vlan, VlanType) VALUES (@DeviceID, @IfIndex, @Vlan, @VlanType)"
                Try
                    Using SQLConn As New MySqlConnection(mConnectionsString)
                        SQLConn.Open()
                        Using SQLComm As New MySqlCommand
                            SQLComm.Connection = SQLConn
                            SQLComm.CommandText = cmdStr
                            SQLComm.Parameters.AddWithValue("@DeviceID", If(DeviceID, ""))
                            SQLComm.Parameters.AddWithValue("@IfIndex", IfIndex)
                            SQLComm.Parameters.AddWithValue("@Vlan", Vlan)
                            SQLComm.Parameters.AddWithValue("@VlanType", _SendVLanType)
                            SQLComm.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("AddSNMPInterfaceVLANConfiguration : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            ' Only failures outside the two branch Try blocks reach this Catch. They are raised
            ' only when DebugDBClass is True.
            If DebugDBClass = True Then
                RaiseEvent LogDBError("AddSNMPInterfaceVLANConfiguration ", ex.Message)
            End If
            Return False
        End Try

    End Function


End Class
