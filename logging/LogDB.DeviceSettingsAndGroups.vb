' Reads and writes the device and device-group tables for LogDB, with every method written twice:
' a SQL Server branch using SqlClient and a MySQL branch using MySqlClient, chosen by the
' configured database type. Each method opens its own connection from mConnectionsString inside a
' Using block, runs one statement and disposes it, so no connection or transaction is shared
' between calls. Text fields are bound as command parameters, while numeric fields and the
' converted address are concatenated into the SQL text. Failures are caught and turned into a
' False or Nothing result and reported through LogDBError, on MySQL in most methods only when
' DebugDBClass is set.
Option Strict Off
Option Explicit On

Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports PelbeVel


Partial Public Class LogDB
    Implements mdInterface.LogDbClass
#Region "Depeendencies"
#End Region
#Region "Enums, Types, and Constants"
#End Region

#Region ""
#End Region

#Region "Devices CRUD"
    ''' <summary>
    ''' On SQL Server the row is found by its numeric address, and deviceid is overwritten with the
    ''' supplied value. On MySQL the row is found by deviceid, and ipaddress is written in the same numeric
    ''' form. Returns False without writing when IPAddress is empty.
    ''' </summary>
    Public Function UpdateDeviceSettings(ByVal IPAddress As String, devicesettings As DeviceSettings) As Boolean Implements mdInterface.LogDbClass.UpdateDeviceSettings
        ' The outer Try catches anything thrown outside the per-database blocks, including in the
        ' device-type mapping, and turns it into False. If the database type is neither MSSQL nor
        ' MYSQL, no branch runs and the function ends with the Boolean default, False.
        Try
            ' Stays 0 when DeviceType matches none of the cases below, so an unknown or misspelled
            ' type string is stored as device type 0 rather than raising an error.
            Dim intDeviceType As Integer = 0
            ' The comparison is exact and case-sensitive under the default binary Option Compare,
            ' so "pix" does not match "PIX" and falls through to 0.
            Select Case devicesettings.DeviceType
                Case "PIX"
                    intDeviceType = Devicetype.PIX
                Case "CISCOVPN"
                    intDeviceType = Devicetype.CISCOVPN
                Case "CISCOACS"
                    intDeviceType = Devicetype.CISCOACS
                Case "IOSSWITCH"
                    intDeviceType = Devicetype.IOSSWITCH
                Case "IOSROUTER"
                    intDeviceType = Devicetype.IOSROUTER
                Case "SNORT"
                    intDeviceType = Devicetype.SNORT
                ' The incoming string and the enum member differ here ("STDSYSLOG" maps to SYSLOG,
                ' as "EQUALLOGICSAN" maps to EQUALLOGIC below), so these strings cannot be derived
                ' from the enum names.
                Case "STDSYSLOG"
                    intDeviceType = Devicetype.SYSLOG
                Case "NEOSEC"
                    intDeviceType = Devicetype.NEOSEC
                Case "EVTLOG"
                    intDeviceType = Devicetype.EVTLOG
                Case "VMHOST"
                    intDeviceType = Devicetype.VMHOST
                Case "PRINTER"
                    intDeviceType = Devicetype.PRINTER
                Case "MERAKIFW"
                    intDeviceType = Devicetype.MERAKIFW
                Case "MERAKIWIFI"
                    intDeviceType = Devicetype.MERAKIWIFI
                Case "MERAKISW"
                    intDeviceType = Devicetype.MERAKISW
                Case "CISCOFTD"
                    intDeviceType = Devicetype.CISCOFTD
                Case "QNAPNAS"
                    intDeviceType = Devicetype.QNAPNAS
                Case "SYNOLOGYNAS"
                    intDeviceType = Devicetype.SYNOLOGYNAS
                Case "EQUALLOGICSAN"
                    intDeviceType = Devicetype.EQUALLOGIC
                Case "WINDOWSAGENT"
                    intDeviceType = Devicetype.WINDOWSAGENT
            End Select

            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' The SQL text is built before the empty-address check, so INET_ATON runs even
                ' when IPAddress is empty. The same converted value is used in both the SET and
                ' the WHERE clause, which means the address column is rewritten with the value it
                ' was matched on.
                Dim SQLString As String = "update devices with (ROWLOCK) set hostname = @hostname, ipaddress = " & INET_ATON(devicesettings.IPAddress) & " , devicetype= " & intDeviceType & " ,active= " & devicesettings.State & ", devicegroup= " & devicesettings.DeviceGroup & ", status= " & devicesettings.Status & ", description=@description, serialnumber=@serialnumber, devicevendor=@devicevendor, devicemodel = @devicemodel, softwareversion = @softwareversion, firmwareversion = @firmwareversion, deviceoid = @deviceoid, deviceid = @deviceid, systemuptime = " & devicesettings.AvailabilitySysUptime & " where ipaddress = " & INET_ATON(devicesettings.IPAddress)
                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        ' The empty check happens after the connection is opened, so an empty
                        ' address still costs a connection open before False is returned.
                        If Not String.IsNullOrEmpty(devicesettings.IPAddress) Then

                            Using cmdWriteData As New SqlClient.SqlCommand(SQLString, connection)
                                ' Each text value falls back to String.Empty, so a property left
                                ' as Nothing still binds a value. SqlClient treats a parameter
                                ' whose value is Nothing as not supplied and fails the command.
                                cmdWriteData.Parameters.AddWithValue("@hostname", If(devicesettings.HostName, String.Empty))
                                cmdWriteData.Parameters.AddWithValue("@description", If(devicesettings.Description, String.Empty))
                                cmdWriteData.Parameters.AddWithValue("@serialnumber", If(devicesettings.SerialNumber, String.Empty))
                                cmdWriteData.Parameters.AddWithValue("@devicevendor", If(devicesettings.DeviceVendor, String.Empty))
                                cmdWriteData.Parameters.AddWithValue("@devicemodel", If(devicesettings.DeviceModel, String.Empty))
                                cmdWriteData.Parameters.AddWithValue("@softwareversion", If(devicesettings.SoftwareVersion, String.Empty))
                                cmdWriteData.Parameters.AddWithValue("@firmwareversion", If(devicesettings.FirmwareVersion, String.Empty))
                                cmdWriteData.Parameters.AddWithValue("@deviceoid", If(devicesettings.SNMP_SysObjectID, String.Empty))
                                cmdWriteData.Parameters.AddWithValue("@deviceid", If(devicesettings.DeviceID, String.Empty))
                                ' Only the SQL Server commands take the class-wide timeout; the
                                ' MySQL command below keeps the provider's default.
                                cmdWriteData.CommandTimeout = _SqlCommandTimeout
                                cmdWriteData.ExecuteNonQuery()
                            End Using
                        Else

                            Return False
                        End If

                    End Using

                    ' True means the statement ran without an exception, not that a row changed.
                    ' ExecuteNonQuery's affected-row count is discarded, so an address that
                    ' matches no row still returns True.
                    Return True
                Catch ex As Exception
                    ' SQL Server errors are always raised with the full exception text, whereas
                    ' the MySQL branch below raises only in debug mode.
                    RaiseEvent LogDBError("UpdateDeviceSettings : Writing data failed ", ex.ToString)
                    Return False
                End Try
            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                ' Unlike the SQL Server statement, this one writes only hostname, address, type,
                ' active, group and status. The active column comes from devicesettings.Active
                ' here, but from devicesettings.State in the SQL Server branch.
                Dim SQLString As String = "update devices set hostname = @hostname, ipaddress = inet_aton(@ipaddress) , devicetype = " & intDeviceType & " ,active = " & devicesettings.Active & ", devicegroup = " & devicesettings.DeviceGroup & ", status = " & devicesettings.Status & " where deviceid = @deviceid"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        If Not String.IsNullOrEmpty(devicesettings.IPAddress) Then

                            Using cmdWriteData As New MySqlCommand(SQLString, connection)
                                cmdWriteData.Parameters.AddWithValue("@hostname", If(devicesettings.HostName, String.Empty))
                                ' The raw dotted address string is bound, and MySQL's own
                                ' inet_aton function converts it on the server. The SQL Server
                                ' branch converts it client-side with INET_ATON instead.
                                cmdWriteData.Parameters.AddWithValue("@ipaddress", devicesettings.IPAddress)
                                cmdWriteData.Parameters.AddWithValue("@deviceid", If(devicesettings.DeviceID, String.Empty))
                                cmdWriteData.ExecuteNonQuery()
                            End Using
                        Else

                            Return False
                        End If

                    End Using

                    Return True
                Catch ex As Exception
                    If Me.DebugDBClass Then
                        ' Appends the full SQL text to the error so the failing statement can be
                        ' seen when debugging.
                        RaiseEvent LogDBError("UpdateDeviceSettings", ex.ToString & " sqlString " & SQLString)
                    End If

                    Return False
                End Try
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Writes only the liveness fields (active and status, plus system uptime on SQL Server) for
    ''' the row whose deviceid matches. Returns False without writing when DeviceID is empty.
    ''' </summary>
    Public Function UpdateDeviceStatus(ByVal devicesettings As DeviceSettings) As Boolean Implements mdInterface.LogDbClass.UpdateDeviceStatus
        Try

            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' Keyed by deviceid on both databases, unlike UpdateDeviceSettings, whose SQL
                ' Server branch matches on address.
                Dim SQLString As String = "update devices with (ROWLOCK) set active = " & devicesettings.State & ", status = " & devicesettings.Status & ", systemuptime = " & devicesettings.AvailabilitySysUptime & " where deviceid = @deviceid"
                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        ' An empty DeviceID returns False before any command is created, so a
                        ' blank id can never update every row through an empty match.
                        If Not String.IsNullOrEmpty(devicesettings.DeviceID) Then
                            Using cmdWriteData As New SqlClient.SqlCommand(SQLString, connection)
                                cmdWriteData.Parameters.AddWithValue("@deviceid", devicesettings.DeviceID)
                                cmdWriteData.CommandTimeout = _SqlCommandTimeout
                                cmdWriteData.ExecuteNonQuery()
                            End Using
                        Else

                            Return False
                        End If

                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("UpdateDeviceSettings : Writing data failed ", ex.ToString)
                    Return False
                End Try
            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                ' MySQL has no systemuptime assignment, so uptime is persisted only on SQL Server.
                Dim SQLString As String = "update devices set active = " & devicesettings.Active & ", status = " & devicesettings.Status & " where deviceid = @deviceid"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        If Not String.IsNullOrEmpty(devicesettings.DeviceID) Then
                            Using cmdWriteData As New MySqlCommand(SQLString, connection)
                                cmdWriteData.Parameters.AddWithValue("@deviceid", devicesettings.DeviceID)
                                cmdWriteData.ExecuteNonQuery()
                            End Using
                        Else

                            Return False
                        End If

                    End Using

                    Return True
                Catch ex As Exception
                    If Me.DebugDBClass Then
                        RaiseEvent LogDBError("UpdateDeviceSettings", ex.Message)
                    End If
                    Return False
                End Try
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes only a row whose deviceid and numeric address both match, so a device id paired with
    ''' a stale address deletes nothing yet still returns True. An empty DeviceID returns False
    ''' without deleting.
    ''' </summary>
    Public Function DeleteDevice(ByVal DeviceID As String, ByVal IPAddress As String) As Boolean Implements mdInterface.LogDbClass.DeleteDevice
        Try
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' The address is converted client-side by INET_ATON in both branches, including
                ' MySQL, unlike the update methods, which use the server's inet_aton on MySQL.
                Dim SQLString As String = "Delete from devices where deviceid = @deviceid and ipaddress = " & INET_ATON(IPAddress)
                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        If Not String.IsNullOrEmpty(DeviceID) Then
                            Using cmdWriteData As New SqlCommand(SQLString, connection)
                                cmdWriteData.Parameters.AddWithValue("@deviceid", DeviceID)
                                cmdWriteData.ExecuteNonQuery()
                            End Using
                        Else

                            Return False
                        End If

                    End Using

                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("DeleteDevice : reading data failed ", ex.Message)
                    Return False
                End Try
            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim SQLString As String = "Delete from devices where deviceid = @deviceid and ipaddress = " & INET_ATON(IPAddress)
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        If Not String.IsNullOrEmpty(DeviceID) Then
                            Using cmdWriteData As New MySqlCommand(SQLString, connection)
                                cmdWriteData.Parameters.AddWithValue("@deviceid", DeviceID)
                                cmdWriteData.ExecuteNonQuery()
                            End Using
                        Else

                            Return False
                        End If

                    End Using

                    Return True
                Catch ex As Exception
                    If Me.DebugDBClass Then
                        RaiseEvent LogDBError("DeleteDevice", ex.Message)
                    End If
                End Try
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region
#Region "Device Group"
    Public Function CreateDeviceGroup(ByVal GroupDescription As String, ByVal devicetype As Integer, ByVal BindToDeviceType As Boolean) As Boolean Implements mdInterface.LogDbClass.CreateDeviceGroup
        Try
            Dim intBindtodevicetype As Integer
            ' Maps the Boolean to the 0/1 integer stored in bindtodevicetype: False gives 0 and
            ' True gives 1.
            If BindToDeviceType = False Then
                intBindtodevicetype = 0
            ElseIf BindToDeviceType = True Then
                intBindtodevicetype = 1
            End If
            Dim SQLSTRING As String = "INSERT INTO DEVICEGROUPS (description,devicetype,bindtodevicetype) VALUES (@description," & devicetype & "," & intBindtodevicetype & ")"
            ' This method and GetAllDeviceGroups select the branch with mDBDatabaseType, while the
            ' other methods use SelectedDatabaseType.
            If mDBDatabaseType = DatabaseType.MSSQL Then
                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using dbcmd As New SqlCommand
                            dbcmd.Connection = connection
                            dbcmd.CommandText = SQLSTRING
                            dbcmd.Parameters.AddWithValue("@description", If(GroupDescription, String.Empty))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    RaiseEvent LogDBError("CreateDeviceGroup : Writing data failed ", ex.ToString & "SQLString " & SQLSTRING)
                    Return False
                End Try
            ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
                ' Rebuilds the same INSERT text as above, so both databases receive identical SQL.
                SQLSTRING = "INSERT INTO DEVICEGROUPS (description,devicetype,bindtodevicetype) VALUES (@description," & devicetype & "," & intBindtodevicetype & ")"
                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        Using dbcmd As New MySqlCommand
                            dbcmd.Connection = connection
                            dbcmd.CommandText = SQLSTRING
                            dbcmd.Parameters.AddWithValue("@description", If(GroupDescription, String.Empty))
                            dbcmd.ExecuteNonQuery()
                        End Using
                    End Using
                    Return True
                Catch ex As Exception
                    ' Unlike most MySQL branches, this error is raised whether or not DebugDBClass
                    ' is set.
                    RaiseEvent LogDBError("CreateDeviceGroup : Writing data failed ", ex.Message)
                    Return False
                End Try
            End If
        Catch ex As Exception
            If Me.DebugDBClass Then
                RaiseEvent LogDBError("CreateDeviceGroup ", ex.ToString)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes a device group by numeric id. Ids of 1 or less are refused with False and the table
    ''' is untouched, so group 1 and any zero or negative id are never deleted here.
    ''' </summary>
    Public Function DeleteDeviceGroup(ByVal GroupID As Integer) As Boolean Implements mdInterface.LogDbClass.DeleteDeviceGroup
        Try
            If SelectedDatabaseType = DatabaseType.MSSQL Then
                ' On SQL Server the id is written as a quoted literal, e.g. GroupID 7 gives "where
                ' id = '7'", while the MySQL text below leaves it unquoted.
                Dim SQLString As String = "Delete from devicegroups where id = '" & GroupID & "'"
                Try
                    Using connection As New SqlConnection(mConnectionsString)
                        connection.Open()
                        Using dbcmd As New SqlCommand
                            ' The guard sits inside the opened connection, so a refused id still
                            ' opens and closes a connection before returning False.
                            If GroupID > 1 Then
                                Using cmdWriteData As New SqlCommand(SQLString, connection)
                                    cmdWriteData.ExecuteNonQuery()
                                End Using
                            Else
                                Return False
                            End If

                        End Using

                        Return True
                    End Using
                Catch ex As Exception
                    RaiseEvent LogDBError("DeleteDeviceGroup : reading data failed ", ex.ToString)
                End Try
            ElseIf SelectedDatabaseType = DatabaseType.MYSQL Then
                Dim SQLString As String = "Delete from devicegroups where id =" & GroupID

                Try
                    Using connection As New MySqlConnection(mConnectionsString)
                        connection.Open()
                        ' Same guard as the SQL Server branch: only ids of 2 and above reach the
                        ' DELETE.
                        If GroupID > 1 Then
                            Using cmdWriteData As New MySqlCommand(SQLString, connection)
                                cmdWriteData.ExecuteNonQuery()
                            End Using
                        Else
                            Return False
                        End If

                    End Using

                    Return True
                Catch ex As Exception
                    If Me.DebugDBClass Then
                        RaiseEvent LogDBError("DeleteDeviceGroup", ex.Message)
                    End If
                End Try
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Reads every device-group row into a DeviceGroupCollection, one DeviceGroupData per row.
    ''' Returns Nothing on error or when the database type matches neither branch.
    ''' </summary>
    Public Function GetAllDeviceGroups() As DeviceGroupCollection Implements mdInterface.LogDbClass.GetAllDeviceGroups
        If mDBDatabaseType = DatabaseType.MSSQL Then
            Dim SQLString As String = "Select id, description, devicetype, bindtodevicetype from devicegroups"
            Dim oDs As New DataSet
            Dim oDevGrp As New DeviceGroupCollection
            Try
                Using connection As New SqlConnection(mConnectionsString)
                    connection.Open()
                    Using cmdReadData As New SqlClient.SqlCommand(SQLString, connection)
                        Using daReadData As New SqlClient.SqlDataAdapter
                            daReadData.SelectCommand = cmdReadData
                            ' Fill puts the result into the DataSet's first table, which is why
                            ' the code reads oDs.Tables(0).
                            daReadData.Fill(oDs)
                            If Not IsNothing(oDs.Tables(0).Rows.Count) Then

                                ' Fields are read by position, so indexes 0 to 3 depend on the
                                ' column order in the SELECT text (id, description, devicetype,
                                ' bindtodevicetype). Reordering the query without changing these
                                ' indexes would put values into the wrong properties.
                                For Each drDevice As DataRow In oDs.Tables(0).Rows
                                    Dim DevGrp As New DeviceGroupData
                                    ' With Option Strict Off, each column value is converted at
                                    ' run time to the property's type. A value that cannot be
                                    ' converted throws, the whole read fails, and the method
                                    ' returns Nothing rather than a partial collection.
                                    DevGrp.DeviceGroupID = drDevice(0)
                                    DevGrp.DeviceGroupDescription = drDevice(1)
                                    DevGrp.DeviceType = drDevice(2)
                                    DevGrp.BindToDeviceType = drDevice(3)
                                    oDevGrp.DeviceGroups.Add(DevGrp)
                                Next
                            End If
                        End Using
                    End Using


                    ' Returning inside the Using closes the connection before the caller receives
                    ' the collection.
                    Return oDevGrp
                End Using
            Catch ex As Exception
                RaiseEvent LogDBError("GetAllDeviceGroups : reading data failed ", ex.ToString)
                ' Callers must handle Nothing as well as an empty collection: Nothing means the
                ' read failed, while a table with no rows yields an empty collection.
                Return Nothing
            Finally
                ' Return has already captured the collection reference before this Finally runs,
                ' so clearing the local does not change what the caller receives.
                oDevGrp = Nothing
                oDs = Nothing
            End Try
        ElseIf mDBDatabaseType = DatabaseType.MYSQL Then
            Dim SQLString As String = "Select id, description, devicetype, bindtodevicetype from devicegroups"
            Dim oDs As New DataSet
            Dim oDevGrp As New DeviceGroupCollection
            Try
                Using connection As New MySqlConnection(mConnectionsString)
                    connection.Open()
                    Using cmdReadData As New MySqlCommand(SQLString, connection)
                        Using daReadData As New MySqlDataAdapter
                            daReadData.SelectCommand = cmdReadData
                            daReadData.Fill(oDs)
                            If Not IsNothing(oDs.Tables(0).Rows.Count) Then

                                ' Same positional mapping as the SQL Server branch, so both
                                ' branches must keep the same SELECT column order.
                                For Each drDevice As DataRow In oDs.Tables(0).Rows
                                    Dim DevGrp As New DeviceGroupData
                                    DevGrp.DeviceGroupID = drDevice(0)
                                    DevGrp.DeviceGroupDescription = drDevice(1)
                                    DevGrp.DeviceType = drDevice(2)
                                    DevGrp.BindToDeviceType = drDevice(3)
                                    oDevGrp.DeviceGroups.Add(DevGrp)
                                Next
                            End If
                        End Using
                    End Using


                    Return oDevGrp
                End Using
            Catch ex As Exception
                ' MySQL read failures are raised only in debug mode; otherwise the caller sees
                ' just the Nothing result.
                If Me.DebugDBClass Then
                    RaiseEvent LogDBError("GetAllDeviceGroups", ex.Message)
                End If
                Return Nothing
            Finally
                oDevGrp = Nothing
                oDs = Nothing
            End Try
        End If
    End Function

#End Region
End Class
