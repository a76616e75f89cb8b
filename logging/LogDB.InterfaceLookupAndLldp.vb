' Reads SNMP interface rows and writes or checks LLDP neighbour rows in either MSSQL or MySQL,
' choosing the client library and SQL text by mDBDatabaseType. Each method opens its own
' connection from mConnectionsString, fills a DataSet or runs one INSERT, and then disposes
' everything through nested Using blocks, so no connection or DataSet is shared between calls.
' Failures are reported through the LogDBError event rather than thrown, and callers get Nothing,
' False or a partial result instead. SNMPgetAllInterfaces hands back the raw DataSet wrapped in
' DataSetData, while SNMPgetInterfaceByDevice and
' SNMPConvertDatasetDataToSNMP_Interface_Status_List map rows by fixed column position into typed
' objects. CheckIfExist_LLDP_Interface and Add_LLDP_Interface work on the same LLDP_Interfaces key
' of DeviceID, IfIndex and PortIndex.
#Region "Imports"
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports PelbeVel
#End Region
Partial Public Class LogDB
    Implements mdInterface.LogDbClass


#Region "Private Variables"

#End Region


#Region "Public Function"
    ''' <summary>
    ''' return a dataset with all interfaces in the snmpinterfaces table
    ''' </summary>
    ''' <returns>DataSetData</returns>
    ''' <remarks></remarks>
    Public Function SNMPgetAllInterfaces() As DataSetData
        ' These locals are declared outside the Try so that the Finally block can clear them. VB
        ' evaluates a Return value before Finally runs, so setting DSD to Nothing there does not
        ' take the result away from the caller.
        Dim SQLString As String = ""
        Dim DS = New DataSet
        Dim DSD As DataSetData = New DataSetData
        Try
            ' The MSSQL query returns 16 columns, ordered by device and then nodeid. They are the
            ' 12 aliased interface fields followed by StatusSeverity, StatusText, InterfaceType
            ' and CollectStats. nodeid appears twice, once as itself and once as 'Interface ID'.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                SQLString = "Select nodeid, ifdescr as 'Description',ifname as 'Name', ifalias as 'Alias', nodeid as 'Interface ID', iftype as 'Interface Type', ifmtu as 'MTU Size'," &
                "ifspeed as 'Speed (bps)', ifphysaddress as 'Physical Address', ifadminstatus as 'Administrative Status', ifoperstatus as 'Operational Status'," &
                "iflastchange as 'Last Change', StatusSeverity, StatusText, InterfaceType, CollectStats from snmpinterfaces order by device, nodeid asc"
                Try
                    Using SQLConnect As New SqlConnection(mConnectionsString)
                        SQLConnect.Open()
                        Using SQLCmd As New SqlCommand(SQLString, SQLConnect)
                            Using SQLAdapter As New SqlDataAdapter
                                SQLAdapter.SelectCommand = SQLCmd
                                SQLAdapter.Fill(DS)
                                ' Rows.Count is an Integer, so this test passes whenever Fill
                                ' leaves a first table. As a result, an empty table still comes
                                ' back with Status True and "Data Retrieved".
                                If Not IsNothing(DS.Tables(0).Rows.Count) Then
                                    DSD.Data = DS
                                    DSD.Status = True
                                    DSD.StatusText = "Data Retrieved"
                                End If

                            End Using
                        End Using
                    End Using
                    Return DSD
                Catch ex As Exception
                    ' On MSSQL a failure is always raised, carrying the full exception text and
                    ' the SQL string, and the caller receives Nothing.
                    RaiseEvent LogDBError("SNMPgetAllInterfaces : reading data failed ", ex.ToString() + " SQLString " + SQLString)
                    Return Nothing
                End Try 'sqlconn

            End If

            ' The MySQL query returns only the 12 aliased fields, without the four status columns.
            ' Column positions 12 to 15 therefore exist only in MSSQL results.
            If mDBDatabaseType = DatabaseType.MYSQL Then

                SQLString = "Select nodeid, ifdescr as 'Description', ifname as 'Name', ifalias as 'Alias', nodeid as 'Interface ID', iftype as 'Interface Type', ifmtu as 'MTU Size'," &
                "ifspeed as 'Speed (bps)', ifphysaddress as 'Physical Address', ifadminstatus as 'Administrative Status', ifoperstatus as 'Operational Status'," &
                    "iflastchange as 'Last Change' from snmpinterfaces order by device, nodeid asc"
                Try
                    Using SQLConnect As New MySqlConnection(mConnectionsString)
                        SQLConnect.Open()
                        Using SQLCmd As New MySqlCommand(SQLString, SQLConnect)
                            Using SQLAdapter As New MySqlDataAdapter
                                SQLAdapter.SelectCommand = SQLCmd
                                SQLAdapter.Fill(DS)
                                If Not IsNothing(DS.Tables(0).Rows.Count) Then
                                    DSD.Data = DS
                                    DSD.Status = True
                                    DSD.StatusText = "Data Retrieved"
                                End If
                            End Using
                        End Using
                    End Using

                    Return DSD
                Catch ex As Exception
                    ' Here the error event is raised only when DebugDBClass is set. The caller
                    ' receives DSD without the fields that a successful fill would have set,
                    ' rather than Nothing.
                    If Me.DebugDBClass Then RaiseEvent LogDBError("SNMPgetAllInterfaces", ex.Message)
                    Return DSD
                End Try 'sqlconn

            End If

            'no valid database type found
            Return Nothing

        Catch ex As Exception
            ' Only errors outside the two inner Try blocks reach here. A database type that is
            ' neither MSSQL nor MYSQL skips both branches and returns Nothing above without
            ' raising any event.
            RaiseEvent LogDBError("SNMPgetAllInterfaces", ex.ToString)
            Return Nothing
        Finally
            DSD = Nothing
            DS = Nothing
            SQLString = Nothing
        End Try

    End Function

#End Region


#Region "Private functions"

    ''' <summary>
    ''' Looks up one interface by device, nodeid and interface type, and maps the first matching row
    ''' into a new SNMP_Interface. It returns Nothing when no row matches, on an MSSQL error and for
    ''' an unknown database type. On a MySQL error it returns whatever object had been built before
    ''' the failure.
    ''' </summary>
    Public Function SNMPgetInterfaceByDevice(Device As Long, InterfaceID As Integer, InterfaceType As SNMP_InterfaceType) As SNMP_Interface

        Dim SQLString As String = ""
        Dim SNMP_Interface As SNMP_Interface = Nothing
        Dim storedInterfaceType As Integer
        ' The MSSQL branch filters InterfaceType by these numbers: PORT_Unclassified is 0,
        ' PORT_Trunk is 2, PORT_Uplink is 3, and every other value is 1.
        If InterfaceType = SNMP_InterfaceType.PORT_Unclassified Then
            storedInterfaceType = 0
        ElseIf InterfaceType = SNMP_InterfaceType.PORT_Trunk Then
            storedInterfaceType = 2
        ElseIf InterfaceType = SNMP_InterfaceType.PORT_Uplink Then
            storedInterfaceType = 3
        Else
            storedInterfaceType = 1
        End If
        Dim DS = New DataSet
        Dim DSD As DataSetData = New DataSetData
        Try
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' All three values are concatenated into the MSSQL text. For example, Device 5,
                ' InterfaceID 3 and PORT_Trunk give "where device = 5 and InterfaceType = 2 and
                ' nodeid = 3".
                SQLString = "Select nodeid, ifdescr as 'Description',ifname as 'Name', ifalias as 'Alias', nodeid as 'Interface ID', iftype as 'Interface Type', ifmtu as 'MTU Size'," &
                    "ifspeed as 'Speed (bps)', ifphysaddress as 'Physical Address', ifadminstatus as 'Administrative Status', ifoperstatus as 'Operational Status'," &
                    "iflastchange as 'Last Change', StatusSeverity, StatusText, InterfaceType, CollectStats from snmpinterfaces where device = " & Device & " and InterfaceType = " & storedInterfaceType & " and nodeid = " & InterfaceID
                Try
                    Using SQLConnect As New SqlConnection(mConnectionsString)
                        SQLConnect.Open()
                        Using SQLCmd As New SqlCommand(SQLString, SQLConnect)
                            Using SQLAdapter As New SqlDataAdapter
                                SQLAdapter.SelectCommand = SQLCmd
                                SQLAdapter.Fill(DS)
                                ' If several rows match, only the first is used. IfIndex takes
                                ' nodeid from column 0, and columns 4 ('Interface ID', the second
                                ' copy of nodeid), 12, 13 and 15 are not read.
                                If DS.Tables(0).Rows.Count > 0 Then
                                    Dim DR As DataRow = DS.Tables(0).Rows(0)
                                    SNMP_Interface = New SNMP_Interface
                                    SNMP_Interface.IfIndex = DR(0)
                                    SNMP_Interface.IfDescr = DR(1)
                                    SNMP_Interface.NodeIfName = DR(2)
                                    SNMP_Interface.NodeIfAlias = DR(3)

                                    SNMP_Interface.IfType = DR(5)
                                    SNMP_Interface.IfMTU = DR(6)
                                    SNMP_Interface.IfSpeed = DR(7)
                                    SNMP_Interface.IfPhysAddress = DR(8)
                                    SNMP_Interface.IfAdminStatus = DR(9)
                                    SNMP_Interface.IfOperStatus = DR(10)
                                    SNMP_Interface.IfLastChange = DR(11)
                                    SNMP_Interface.InterfaceType = DR(14)
                                End If
                            End Using
                        End Using
                    End Using
                    Return SNMP_Interface
                Catch ex As Exception
                    RaiseEvent LogDBError("SNMPgetInterfacesByDevice : reading data failed ", ex.ToString() + " SQLString " + SQLString)
                    Return Nothing
                End Try 'sqlconn

            End If

            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' Device is still concatenated into the MySQL text, while type and ID go in as
                ' parameters. storedInterfaceType is not used in this branch, so the stored number
                ' compared here can differ from the MSSQL branch for the same enum value.
                SQLString = "Select nodeid, ifdescr as 'Description', ifname as 'Name', ifalias as 'Alias', nodeid as 'Interface ID', iftype as 'Interface Type', ifmtu as 'MTU Size'," &
                "ifspeed as 'Speed (bps)', ifphysaddress as 'Physical Address', ifadminstatus as 'Administrative Status', ifoperstatus as 'Operational Status'," &
                    "iflastchange as 'Last Change', StatusSeverity, StatusText, InterfaceType, CollectStats from snmpinterfaces where device = " & Device & " and InterfaceType = @InterfaceType and nodeid = @InterfaceID"
                Try
                    Using SQLConnect As New MySqlConnection(mConnectionsString)
                        SQLConnect.Open()
                        Using SQLCmd As New MySqlCommand(SQLString, SQLConnect)
                            ' InterfaceType holds the enum value, as SNMP_AddInterface stores it.
                            SQLCmd.Parameters.AddWithValue("@InterfaceType", CInt(InterfaceType))
                            SQLCmd.Parameters.AddWithValue("@InterfaceID", InterfaceID)
                            Using SQLAdapter As New MySqlDataAdapter
                                SQLAdapter.SelectCommand = SQLCmd
                                SQLAdapter.Fill(DS)
                                ' The mapping is identical to the MSSQL branch, so column
                                ' positions must stay in step in both SELECT lists; column 14 is
                                ' InterfaceType in both.
                                If DS.Tables(0).Rows.Count > 0 Then
                                    Dim DR As DataRow = DS.Tables(0).Rows(0)
                                    SNMP_Interface = New SNMP_Interface
                                    SNMP_Interface.IfIndex = DR(0)
                                    SNMP_Interface.IfDescr = DR(1)
                                    SNMP_Interface.NodeIfName = DR(2)
                                    SNMP_Interface.NodeIfAlias = DR(3)

                                    SNMP_Interface.IfType = DR(5)
                                    SNMP_Interface.IfMTU = DR(6)
                                    SNMP_Interface.IfSpeed = DR(7)
                                    SNMP_Interface.IfPhysAddress = DR(8)
                                    SNMP_Interface.IfAdminStatus = DR(9)
                                    SNMP_Interface.IfOperStatus = DR(10)
                                    SNMP_Interface.IfLastChange = DR(11)
                                    SNMP_Interface.InterfaceType = DR(14)
                                End If
                            End Using
                        End Using
                    End Using
                    Return SNMP_Interface
                Catch ex As Exception
                    ' MySQL errors here are always raised, but only with the message. The result
                    ' can be an object that was already partly filled when a column assignment
                    ' failed.
                    RaiseEvent LogDBError("SNMPgetInterfacesByDevice", ex.Message)
                    Return SNMP_Interface
                End Try 'sqlconn

            End If

            'no valid database type found
            Return Nothing

        Catch ex As Exception
            RaiseEvent LogDBError("SNMPgetInterfacesByDevice", ex.ToString)
            Return Nothing
        Finally
            ' Clearing SNMP_Interface here does not alter the value already chosen by the Return.
            DSD = Nothing
            DS = Nothing
            SNMP_Interface = Nothing
            SQLString = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Converts every row of the dataset's first table into an SNMP_Interface_status by fixed
    ''' column position. A Nothing dataset yields an empty list, and the function never returns
    ''' Nothing.
    ''' </summary>
    Public Function SNMPConvertDatasetDataToSNMP_Interface_Status_List(InterfaceDataset As DataSet) As List(Of SNMP_Interface_status)
        Dim result As New List(Of SNMP_Interface_status)
        Try


            If Not IsNothing(InterfaceDataset) Then
                ' Each row must have at least 19 columns in this fixed order, with ifInbps and
                ' ifOutbps at 17 and 18. A missing column or a failed cast is caught below, and
                ' the list returns only the rows already converted, and an error event is raised.
                For Each dr As DataRow In InterfaceDataset.Tables(0).Rows
                    Dim newinterface As New SNMP_Interface_status
                    With newinterface
                        ' Device_Id is stored as text, while Device takes the raw column value.
                        If Not IsDBNull(dr(0)) Then .Device_Id = dr(0).ToString
                        If Not IsDBNull(dr(1)) Then .Device = dr(1)
                        ' Text fields receive an empty string for DBNull. Numeric fields such as
                        ' Device, IfIndex, IfType, IfMTU, IfSpeed, the status fields, Severity and
                        ' InterfaceType are simply left at whatever the new object holds.
                        If Not IsDBNull(dr(2)) Then
                            .IfDescr = dr(2).ToString
                        Else
                            .IfDescr = ""
                        End If
                        If Not IsDBNull(dr(3)) Then
                            .NodeIfName = dr(3).ToString
                        Else
                            .NodeIfName = ""
                        End If
                        If Not IsDBNull(dr(4)) Then
                            .NodeIfAlias = dr(4).ToString
                        Else
                            .NodeIfAlias = ""
                        End If

                        If Not IsDBNull(dr(5)) Then .IfIndex = dr(5)


                        If Not IsDBNull(dr(6)) Then .IfType = dr(6)
                        If Not IsDBNull(dr(7)) Then .IfMTU = dr(7)
                        If Not IsDBNull(dr(8)) Then .IfSpeed = dr(8)
                        If Not IsDBNull(dr(9)) Then
                            .IfPhysAddress = dr(9).ToString
                        Else
                            .IfPhysAddress = ""
                        End If

                        If Not IsDBNull(dr(10)) Then .IfAdminStatus = dr(10)
                        If Not IsDBNull(dr(11)) Then .IfOperStatus = dr(11)
                        If Not IsDBNull(dr(12)) Then
                            .IfLastChange = dr(12).ToString
                        Else
                            .IfLastChange = ""
                        End If
                        If Not IsDBNull(dr(13)) Then .Severity = dr(13)
                        If Not IsDBNull(dr(14)) Then
                            .StatusText = dr(14).ToString
                        Else
                            .StatusText = ""
                        End If
                        If Not IsDBNull(dr(15)) Then .InterfaceType = dr(15)
                        ' CollectStats is read as a number and turned into a Boolean: for example,
                        ' 1 becomes True and 0 becomes False. A value that CInt cannot convert
                        ' throws and ends the loop.
                        If Not IsDBNull(dr(16)) Then .CollectStats = CInt(dr(16)) <> 0
                        If Not IsDBNull(dr(17)) Then
                            ' Unlike the other numeric fields, the two traffic rates are set
                            ' explicitly to 0 when the column is DBNull.
                            .ifInbps = dr(17)
                        Else
                            .ifInbps = 0
                        End If
                        If Not IsDBNull(dr(18)) Then
                            .ifOutbps = dr(18)
                        Else
                            .ifOutbps = 0
                        End If
                    End With
                    result.Add(newinterface)
                Next

            End If
            Return result

        Catch ex As Exception
            ' A dataset that has no Tables(0) also lands here, giving an empty list plus an error
            ' event.
            RaiseEvent LogDBError("SNMPConvertDatasetDataToSNMP_Interface_Status_List", ex.ToString)
            Return result
        End Try

    End Function


    ''' <summary>
    ''' Tests whether LLDP_Interfaces holds exactly one row for a DeviceID, IfIndex and PortIndex
    ''' triple, the key that Add_LLDP_Interface fills from LocalIfIndex and RemoteLocalPortNum. It
    ''' returns False for an empty DeviceID, for an unknown database type and on any error.
    ''' </summary>
    Public Function CheckIfExist_LLDP_Interface(DeviceID As String, IfIndex As Integer, PortIndex As Integer) As Boolean
        Try
            Dim SQL As String
            Dim DS = New DataSet
            If String.IsNullOrEmpty(DeviceID) Then
                Return False
            End If
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' WITH (NOLOCK) lets the MSSQL read see uncommitted rows without waiting on locks.
                ' DeviceID is passed as a parameter, while the two integers are concatenated into
                ' the text.
                SQL = "Select DeviceID from LLDP_Interfaces with (NOLOCK) where DeviceID = @DeviceID and IfIndex = " & IfIndex & " and PortIndex = " & PortIndex
                Try
                    Using Sqlconn As New SqlConnection(mConnectionsString)
                        Sqlconn.Open()
                        Using SqlCmd As New SqlCommand(SQL, Sqlconn)
                            SqlCmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using SqlAdapter As New SqlDataAdapter
                                SqlAdapter.SelectCommand = SqlCmd
                                SqlAdapter.Fill(DS)
                                ' The test is for exactly one row, so a triple stored twice or
                                ' more also returns False.
                                If DS.Tables(0).Rows.Count = 1 Then
                                    Return True 'data found 
                                Else
                                    Return False
                                End If

                            End Using
                        End Using
                    End Using

                Catch ex As Exception
                    RaiseEvent LogDBError("CheckIfExist_Asset_HW_LogicalDisk : reading data failed ", ex.ToString)
                    Return False
                Finally
                    ' This Finally runs after either Return above and only drops the local DataSet
                    ' reference.
                    DS = Nothing
                End Try
            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                SQL = "Select DeviceID from LLDP_Interfaces where DeviceID = @DeviceID and IfIndex = " & IfIndex & " and PortIndex = " & PortIndex

                Try
                    Using MySqlConn As New MySqlConnection(mConnectionsString)
                        MySqlConn.Open()
                        Using MySqlCmd As New MySqlCommand(SQL, MySqlConn)
                            MySqlCmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                            Using MySqlAdapter As New MySqlDataAdapter
                                MySqlAdapter.SelectCommand = MySqlCmd
                                MySqlAdapter.Fill(DS)
                                If DS.Tables(0).Rows.Count = 1 Then
                                    Return True 'data found 
                                Else
                                    Return False
                                End If

                            End Using
                        End Using
                    End Using

                Catch ex As Exception
                    ' MySQL errors are reported only when DebugDBClass is set. The outer Catch
                    ' below returns False without raising any event.
                    If Me.DebugDBClass Then RaiseEvent LogDBError("CheckIfExist_Asset_HW_LogicalDisk", ex.Message)
                    Return False
                End Try
            End If

            Return False

        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Inserts one LLDP neighbour row without first checking whether the row already exists. It
    ''' returns True once ExecuteNonQuery completes. It returns False for Nothing input, an empty
    ''' DeviceID or any error, and for an unknown database type, where the function ends without a
    ''' Return and yields the Boolean default.
    ''' </summary>
    Public Function Add_LLDP_Interface(LLDP_Interface As SNMP_LLDP_Interface) As Boolean

        Dim ManagementAddressString As String = ""
        Dim ManagementAddressStringList As New List(Of String)

        Try
            If IsNothing(LLDP_Interface) Then Return False
            If String.IsNullOrEmpty(LLDP_Interface.DeviceID) Then Return False

            ' The discover time is converted once, with the MSSQL database type argument, and the
            ' same number is written by both branches.
            Dim Discovertimeatutc As Long = mdSyslogFunctions.DateTimeToUtc(LLDP_Interface.discoverTime, PelbeVel.DatabaseType.MSSQL)

            ' Addresses are joined with a comma and a space, so two entries A and B give "A, B".
            ' Nothing or an empty collection gives an empty string.
            If Not IsNothing(LLDP_Interface.RemoteManagementAddress) Then
                For Each Address As String In LLDP_Interface.RemoteManagementAddress
                    ManagementAddressStringList.Add(Address)
                Next
                If ManagementAddressStringList.Count > 0 Then
                    ManagementAddressString = String.Join(", ", ManagementAddressStringList.ToArray)
                End If

            Else
                ManagementAddressString = ""
            End If

            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' IfIndex, PortIndex and discoverTime are concatenated as numbers, while every
                ' string goes in as a parameter. If(x, "") turns a Nothing property into an empty
                ' string, so no parameter is sent as null.
                Dim SQLString = "INSERT INTO LLDP_Interfaces (DeviceID, IfIndex, PortIndex, PortDescription, DeviceSystem, ChassisID, ManagementAddress, discoverTime, Hostname) " _
           & "VALUES (@DeviceID," _
           & LLDP_Interface.LocalIfIndex & "," _
           & LLDP_Interface.RemoteLocalPortNum & "," _
           & "@PortDescription," _
           & "@DeviceSystem," _
           & "@ChassisID," _
       & "@ManagementAddress, " _
         & Discovertimeatutc & ", " _
        & "@Hostname)"

                Try
                    Using SqlConn As New SqlConnection(mConnectionsString)
                        SqlConn.Open()
                        Using SqlCmd As New SqlCommand()
                            SqlCmd.Connection = SqlConn
                            SqlCmd.CommandText = SQLString
                            SqlCmd.Parameters.AddWithValue("@DeviceID", LLDP_Interface.DeviceID)
                            SqlCmd.Parameters.AddWithValue("@PortDescription", If(LLDP_Interface.RemotePortDescription, ""))
                            SqlCmd.Parameters.AddWithValue("@DeviceSystem", If(LLDP_Interface.RemoteSystem, ""))
                            SqlCmd.Parameters.AddWithValue("@ChassisID", If(LLDP_Interface.RemoteChassisID, ""))
                            SqlCmd.Parameters.AddWithValue("@ManagementAddress", ManagementAddressString)
                            SqlCmd.Parameters.AddWithValue("@Hostname", If(LLDP_Interface.RemoteHostname, ""))
                            SqlCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' MSSQL write failures are always raised, but only with the exception message.
                    RaiseEvent LogDBError("Add_LLDP_Interface : Writing Data failed ", ex.Message)
                    Return False
                End Try 'sqlconn

            End If
            If mDBDatabaseType = DatabaseType.MYSQL Then

                ' The MySQL statement is the same text as the MSSQL one, so both branches write
                ' the same columns in the same order.
                Dim SQLString = "INSERT INTO LLDP_Interfaces (DeviceID, IfIndex, PortIndex, PortDescription, DeviceSystem, ChassisID, ManagementAddress, discoverTime, Hostname) " _
                    & "VALUES (@DeviceID," _
                    & LLDP_Interface.LocalIfIndex & "," _
                    & LLDP_Interface.RemoteLocalPortNum & "," _
                    & "@PortDescription," _
                    & "@DeviceSystem," _
                    & "@ChassisID," _
                & "@ManagementAddress, " _
                  & Discovertimeatutc & ", " _
                 & "@Hostname)"

                Try
                    Using MySqlConn As New MySqlConnection(mConnectionsString)
                        MySqlConn.Open()
                        Using MySqlCmd As New MySqlCommand()
                            MySqlCmd.Connection = MySqlConn
                            MySqlCmd.CommandText = SQLString
                            MySqlCmd.Parameters.AddWithValue("@DeviceID", LLDP_Interface.DeviceID)
                            MySqlCmd.Parameters.AddWithValue("@PortDescription", If(LLDP_Interface.RemotePortDescription, ""))
                            MySqlCmd.Parameters.AddWithValue("@DeviceSystem", If(LLDP_Interface.RemoteSystem, ""))
                            MySqlCmd.Parameters.AddWithValue("@ChassisID", If(LLDP_Interface.RemoteChassisID, ""))
                            MySqlCmd.Parameters.AddWithValue("@ManagementAddress", ManagementAddressString)
                            MySqlCmd.Parameters.AddWithValue("@Hostname", If(LLDP_Interface.RemoteHostname, ""))
                            MySqlCmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' MySQL write failures are likewise always raised, unlike read failures in
                    ' this class, which depend on DebugDBClass.
                    RaiseEvent LogDBError("Add_LLDP_Interface : Writing data failed ", ex.Message)
                    Return False
                End Try 'sqlconn

            End If
        Catch ex As Exception

            ' Only exceptions outside the inner Try blocks reach here, such as one from the time
            ' conversion or from the address loop. They are raised only when DebugDBClass is set.
            If Me.DebugDBClass Then RaiseEvent LogDBError("Add_LLDP_Interface ", ex.Message)
            Return False
        End Try

    End Function
#End Region 'Private functions

End Class
