' Reads virtual-machine guest NIC rows from either a Microsoft SQL Server or a MySQL database,
' chosen by mDBDatabaseType, and turns each row into a vmGuestNic. NULL text columns become empty
' strings and a NULL switch port becomes 0. One lookup returns every NIC for an infrastructure ID
' and instance UUID. The other joins to vmInfrastructureNetwork and returns a NIC only when
' exactly one row matches the network moref. Both open their own connection per call from
' mConnectionsString, report failures through the LogDBError event instead of throwing, and then
' return Nothing. The constructor prepares a debug event log, a reconnect timer, a writable
' performance counter and the timer intervals, in that order.
Imports System.timers
Imports FG.Common.PelbeVel
Imports MySql.Data.MySqlClient
Imports System.Data.SqlClient
Imports System.Threading
Imports FG.Common.Strings
Imports FG.Common.mdInterface
Imports FG.Common
Imports FG.Common.FGError
Imports FG.Common.CheckPoint_Syslog
Imports System.IO.Compression

Partial Public Class LogDB
    Implements LogDbClass

    ''' <summary>
    ''' Non-generic Queue, so items come out as Object and must be cast by whoever dequeues them.
    ''' </summary>
    Dim dbLogQueue As New Queue
    ''' <summary>
    ''' Sixty Long slots, indices 0 to 59, because VB array bounds give the upper index rather than
    ''' the length; dbQueueBufferStats has the same shape.
    ''' </summary>
    Dim dbStats(59) As Long
    Dim dbQueueBufferStats(59) As Long
    ''' <summary>
    ''' Each ThreadStart only wraps its target method; building these delegates with the instance
    ''' starts no thread, so each must still be passed to a Thread and started.
    ''' </summary>
    Dim dblogFileThreadStart As New ThreadStart(AddressOf dbWriteLogThread)
    Dim dblogFileStatsThreadStart As New ThreadStart(AddressOf dbStatsTimerElapsed)
    Dim dblogFileQueueDataThreadStart As New ThreadStart(AddressOf dbFileLogDataThread)
    Dim dblogFileQueueWriteDataThreadStart As New ThreadStart(AddressOf dbFileQueueLogWriteDataThread)


    ''' <summary>
    ''' Public EventLog handle that initDebugEventlog configures during construction; until then its
    ''' Source and Log are unset.
    ''' </summary>
    Public DebugEventlog As New EventLog
    ''' <summary>
    ''' Public non-generic queue, separate from the private dbLogQueue.
    ''' </summary>
    Public DbQueue As New Queue
    ''' <summary>
    ''' Raised by the error paths below with a routine name and a message text.
    ''' </summary>
    Public Event LogDBError As LogDBErrorEventHandler Implements LogDbClass.LogDBError
    ''' <summary>
    ''' Two-dimensional array of one row and nine columns (upper bounds 0 and 8), with every element
    ''' Nothing until filled.
    ''' </summary>
    Public EventLogParCol(0, 8) As SqlParameter

    Private _QueueCounter As Long = 10000

    ''' <summary>
    ''' Default of 30, which the constructor sets again.
    ''' </summary>
    Private _SqlCommandTimeout As Integer = 30
    ''' <summary>
    ''' Plain get and set over _SqlCommandTimeout with no range check, so zero or negative values
    ''' are stored as given.
    ''' </summary>
    Property CommandTimeout As Integer Implements LogDbClass.CommandTimeout
        Get
            Return _SqlCommandTimeout
        End Get
        Set(value As Integer)
            _SqlCommandTimeout = value
        End Set
    End Property
    ''' <summary>
    ''' Returns every guest NIC stored for the infrastructure ID and instance UUID, one vmGuestNic
    ''' per row in result order, or an empty list when nothing matches. A null argument is sent as
    ''' an empty string, which then matches only rows holding an empty value. Returns Nothing on any
    ''' failure, and also when the database type is neither MSSQL nor MYSQL.
    ''' </summary>
    Public Function vmgetInfrastructureDeviceGuestNicByvmInstanceUUID(ByVal vmInfrastructureID As String, ByVal vmInstanceUUID As String) As List(Of vmGuestNic) Implements LogDbClass.vmgetInfrastructureDeviceGuestNicByvmInstanceUUID
        Dim dtResults As New DataSet
        Dim mvmGuestNicList As New List(Of vmGuestNic)

        Try
            ' connect to sql database add
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' Rows are read by position 0 to 10, so adding or reordering columns here shifts
                ' every lRow index below.
                Dim cmd As String = "Select vmInfrastructureID, vmInstanceUUID, ID, Name, Connected, IPAddress, IPv6Address, MacAddress, NetworkName, NICType, SwitchPort from vmInfrastructureDeviceGuestNic where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"
                Try
                    Using dbSQLConnection As New SqlConnection(mConnectionsString)
                        dbSQLConnection.Open()
                        Dim objSQLCommand As New SqlCommand(cmd, dbSQLConnection)
                        ' Values are bound as parameters rather than concatenated into the SQL,
                        ' and If(x, "") turns Nothing into an empty string so the parameter always
                        ' carries a value.
                        objSQLCommand.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                        objSQLCommand.Parameters.AddWithValue("@vmInstanceUUID", If(vmInstanceUUID, ""))
                        Using adapter As New SqlDataAdapter()
                            adapter.SelectCommand = objSQLCommand
                            ' The connection is already open, so Fill leaves it open and adds a
                            ' table to dtResults; the rows are copied into the list before the
                            ' Using blocks dispose the connection.
                            adapter.Fill(dtResults)
                            If Not IsNothing(dtResults.Tables(0)) Then
                                For Each lRow As DataRow In dtResults.Tables(0).Rows
                                    Dim lvmGuestNic As New vmGuestNic
                                    lvmGuestNic.vmInfrastructureID = lRow(0).ToString
                                    lvmGuestNic.vmInstanceUUID = lRow(1).ToString
                                    ' ID is copied as the raw value and converted by late binding
                                    ' to the property's type; a value that cannot convert throws,
                                    ' and the whole call then returns Nothing.
                                    lvmGuestNic.ID = lRow(2)
                                    If Not IsDBNull(lRow(3)) Then
                                        lvmGuestNic.Name = lRow(3).ToString
                                    Else
                                        lvmGuestNic.Name = ""
                                    End If
                                    ' A NULL Connected column counts as 0. Only 0 and 1 are
                                    ' mapped, so any other value, such as 2, leaves Connected at
                                    ' whatever a new vmGuestNic holds.
                                    Dim lConnectedVal As Integer = 0
                                    If Not IsDBNull(lRow(4)) Then
                                        lConnectedVal = CInt(lRow(4))
                                    End If
                                    Select Case lConnectedVal
                                        Case 0
                                            lvmGuestNic.Connected = 0
                                        Case 1
                                            lvmGuestNic.Connected = 1
                                    End Select
                                    If Not IsDBNull(lRow(5)) Then
                                        lvmGuestNic.IPAddress = lRow(5).ToString
                                    Else
                                        lvmGuestNic.IPAddress = ""
                                    End If
                                    If Not IsDBNull(lRow(6)) Then
                                        lvmGuestNic.IPv6Address = lRow(6).ToString
                                    Else
                                        lvmGuestNic.IPv6Address = ""
                                    End If
                                    If Not IsDBNull(lRow(7)) Then
                                        lvmGuestNic.MacAddress = lRow(7).ToString
                                    Else
                                        lvmGuestNic.MacAddress = ""
                                    End If
                                    If Not IsDBNull(lRow(8)) Then
                                        lvmGuestNic.NetworkName = lRow(8).ToString
                                    Else
                                        lvmGuestNic.NetworkName = ""
                                    End If
                                    If Not IsDBNull(lRow(9)) Then
                                        lvmGuestNic.NICType = lRow(9).ToString
                                    Else
                                        lvmGuestNic.NICType = ""
                                    End If
                                    If Not IsDBNull(lRow(10)) Then
                                        ' CInt throws on a non-numeric or out-of-range value, so
                                        ' one bad row discards the whole list and the call returns
                                        ' Nothing.
                                        lvmGuestNic.SwitchPort = CInt(lRow(10))
                                    Else
                                        lvmGuestNic.SwitchPort = 0
                                    End If
                                    mvmGuestNicList.Add(lvmGuestNic)
                                Next
                            Else
                                Return Nothing
                            End If
                        End Using
                    End Using
                    ' Reached after the adapter and connection are disposed; the list may be
                    ' empty.
                    Return mvmGuestNicList
                Catch ex As Exception
                    ' MSSQL failures are always reported, with the full exception text including
                    ' the stack trace.
                    RaiseEvent LogDBError("vmgetInfrastructureDeviceGuestNicByvmInstanceUUID : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    ' Runs on every exit from the inner Try, including the returns above.
                    dtResults = Nothing
                End Try
            End If

            ' Checked separately from the MSSQL branch, and that branch returns on every path, so
            ' this code runs only for MYSQL.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                Dim cmd As String = "Select vmInfrastructureID, vmInstanceUUID, ID, Name, Connected, IPAddress, IPv6Address, MacAddress, NetworkName, NICType, SwitchPort from vmInfrastructureDeviceGuestNic where vmInfrastructureID = @vmInfrastructureID and vmInstanceUUID = @vmInstanceUUID"
                Try
                    Using dbMySQLConnection As New MySqlConnection(mConnectionsString)
                        dbMySQLConnection.Open()
                        Dim objMySQLCommand As New MySqlCommand(cmd, dbMySQLConnection)
                        objMySQLCommand.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                        objMySQLCommand.Parameters.AddWithValue("@vmInstanceUUID", If(vmInstanceUUID, ""))

                        Using adapter As New MySqlDataAdapter()
                            adapter.SelectCommand = objMySQLCommand
                            adapter.Fill(dtResults)

                            If Not IsNothing(dtResults.Tables(0)) Then
                                For Each lRow As DataRow In dtResults.Tables(0).Rows
                                    Dim lvmGuestNic As New vmGuestNic
                                    lvmGuestNic.vmInfrastructureID = lRow(0).ToString
                                    lvmGuestNic.vmInstanceUUID = lRow(1).ToString
                                    lvmGuestNic.ID = lRow(2)
                                    If Not IsDBNull(lRow(3)) Then
                                        lvmGuestNic.Name = lRow(3).ToString
                                    Else
                                        lvmGuestNic.Name = ""
                                    End If
                                    Dim lConnectedVal As Integer = 0
                                    If Not IsDBNull(lRow(4)) Then
                                        lConnectedVal = CInt(lRow(4))
                                    End If
                                    Select Case lConnectedVal
                                        Case 0
                                            lvmGuestNic.Connected = 0
                                        Case 1
                                            lvmGuestNic.Connected = 1
                                    End Select
                                    If Not IsDBNull(lRow(5)) Then
                                        lvmGuestNic.IPAddress = lRow(5).ToString
                                    Else
                                        lvmGuestNic.IPAddress = ""
                                    End If
                                    If Not IsDBNull(lRow(6)) Then
                                        lvmGuestNic.IPv6Address = lRow(6).ToString
                                    Else
                                        lvmGuestNic.IPv6Address = ""
                                    End If
                                    If Not IsDBNull(lRow(7)) Then
                                        lvmGuestNic.MacAddress = lRow(7).ToString
                                    Else
                                        lvmGuestNic.MacAddress = ""
                                    End If
                                    If Not IsDBNull(lRow(8)) Then
                                        lvmGuestNic.NetworkName = lRow(8).ToString
                                    Else
                                        lvmGuestNic.NetworkName = ""
                                    End If
                                    If Not IsDBNull(lRow(9)) Then
                                        lvmGuestNic.NICType = lRow(9).ToString
                                    Else
                                        lvmGuestNic.NICType = ""
                                    End If
                                    If Not IsDBNull(lRow(10)) Then
                                        lvmGuestNic.SwitchPort = CInt(lRow(10))
                                    Else
                                        lvmGuestNic.SwitchPort = 0
                                    End If
                                    mvmGuestNicList.Add(lvmGuestNic)
                                Next
                            Else
                                Return Nothing
                            End If
                        End Using
                    End Using
                    Return mvmGuestNicList
                Catch ex As Exception
                    ' MySQL failures are reported only when DebugDBClass is True, and only with
                    ' the exception message, not the stack trace.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmgetInfrastructureDeviceGuestNicByvmInstanceUUID", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If
            ' Reached when the database type matches neither branch.
            Return Nothing
        Catch ex As Exception
            ' Catches anything the inner handlers let through, such as an exception thrown by a
            ' LogDBError handler, and returns Nothing without reporting it.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Finds the one guest NIC of an instance that sits on the network identified by NetworkMoref.
    ''' The NIC's NetworkName is matched against the vmInfrastructureNetwork row of the same
    ''' infrastructure. Returns Nothing when no row or more than one row matches, on any error, or
    ''' for an unknown database type.
    ''' </summary>
    Public Function vmgetInfrastructureDeviceGuestNicByVirtualInfrastructureIDAndMoref(ByVal vmInfrastructureID As String, ByVal vmInstanceUUID As String, ByVal NetworkMoref As String) As vmGuestNic
        Dim dtResults As New DataSet

        Try
            ' connect to sql database add
            If mDBDatabaseType = DatabaseType.MSSQL Then
                ' The inner join keeps only NICs whose NetworkName equals that of a network row in
                ' the same infrastructure whose vmMoref is the given moref. Columns come back in
                ' the same order as in the list query, so the same positional reads apply.
                Dim cmd As String = "Select g.vmInfrastructureID, g.vmInstanceUUID, g.ID, g.Name, g.Connected, g.IPAddress, g.IPv6Address, g.MacAddress, g.NetworkName, g.NICType, g.SwitchPort from vmInfrastructureDeviceGuestNic g inner join vmInfrastructureNetwork n on n.vmInfrastructureID = g.vmInfrastructureID and n.NetworkName = g.NetworkName where g.vmInfrastructureID = @vmInfrastructureID and g.vmInstanceUUID = @vmInstanceUUID and n.vmMoref = @NetworkMoref"
                Try
                    Using dbSQLConnection As New SqlConnection(mConnectionsString)
                        dbSQLConnection.Open()
                        Dim objSQLCommand As New SqlCommand(cmd, dbSQLConnection)
                        objSQLCommand.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                        objSQLCommand.Parameters.AddWithValue("@vmInstanceUUID", If(vmInstanceUUID, ""))
                        objSQLCommand.Parameters.AddWithValue("@NetworkMoref", If(NetworkMoref, ""))
                        Using adapter As New SqlDataAdapter()
                            adapter.SelectCommand = objSQLCommand
                            adapter.Fill(dtResults)

                            If Not IsNothing(dtResults.Tables(0)) Then
                                ' Exit Try leaves the inner Try, running Finally, and falls
                                ' through. The MYSQL check then fails and the method ends at the
                                ' final Return Nothing, so zero matches, or two NICs on the same
                                ' network, both yield Nothing.
                                If dtResults.Tables(0).Rows.Count <> 1 Then Exit Try
                                Dim lRow As DataRow = dtResults.Tables(0).Rows(0)
                                If IsNothing(lRow) Then Exit Try
                                Dim lvmGuestNic As New vmGuestNic
                                lvmGuestNic.vmInfrastructureID = lRow(0).ToString
                                lvmGuestNic.vmInstanceUUID = lRow(1).ToString
                                lvmGuestNic.ID = lRow(2)
                                If Not IsDBNull(lRow(3)) Then
                                    lvmGuestNic.Name = lRow(3).ToString
                                Else
                                    lvmGuestNic.Name = ""
                                End If
                                Dim lConnectedVal As Integer = 0
                                If Not IsDBNull(lRow(4)) Then
                                    lConnectedVal = CInt(lRow(4))
                                End If
                                Select Case lConnectedVal
                                    Case 0
                                        lvmGuestNic.Connected = 0
                                    Case 1
                                        lvmGuestNic.Connected = 1
                                End Select
                                If Not IsDBNull(lRow(5)) Then
                                    lvmGuestNic.IPAddress = lRow(5).ToString
                                Else
                                    lvmGuestNic.IPAddress = ""
                                End If
                                If Not IsDBNull(lRow(6)) Then
                                    lvmGuestNic.IPv6Address = lRow(6).ToString
                                Else
                                    lvmGuestNic.IPv6Address = ""
                                End If
                                If Not IsDBNull(lRow(7)) Then
                                    lvmGuestNic.MacAddress = lRow(7).ToString
                                Else
                                    lvmGuestNic.MacAddress = ""
                                End If
                                If Not IsDBNull(lRow(8)) Then
                                    lvmGuestNic.NetworkName = lRow(8).ToString
                                Else
                                    lvmGuestNic.NetworkName = ""
                                End If
                                If Not IsDBNull(lRow(9)) Then
                                    lvmGuestNic.NICType = lRow(9).ToString
                                Else
                                    lvmGuestNic.NICType = ""
                                End If
                                If Not IsDBNull(lRow(10)) Then
                                    lvmGuestNic.SwitchPort = CInt(lRow(10))
                                Else
                                    lvmGuestNic.SwitchPort = 0
                                End If
                                Return lvmGuestNic
                            Else
                                Return Nothing
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    ' Reported with the full exception text.
                    RaiseEvent LogDBError("vmgetInfrastructureNetworkByVirtualInfrastructureIDAndMoref : reading data failed ", ex.ToString)
                    Return Nothing
                Finally
                    dtResults = Nothing
                End Try
            End If

            ' Also reached for MSSQL after an Exit Try above, but this type check stops it there.
            If mDBDatabaseType = DatabaseType.MYSQL Then
                ' This query binds the same three parameters as the MSSQL query.
                Dim cmd As String = "Select g.vmInfrastructureID, g.vmInstanceUUID, g.ID, g.Name, g.Connected, g.IPAddress, g.IPv6Address, g.MacAddress, g.NetworkName, g.NICType, g.SwitchPort from vmInfrastructureDeviceGuestNic g inner join vmInfrastructureNetwork n on n.vmInfrastructureID = g.vmInfrastructureID and n.NetworkName = g.NetworkName where g.vmInfrastructureID = @vmInfrastructureID and g.vmInstanceUUID = @vmInstanceUUID and n.vmMoref = @NetworkMoref"
                Try
                    Using dbMySQLConnection As New MySqlConnection(mConnectionsString)
                        dbMySQLConnection.Open()
                        Dim objMySQLCommand As New MySqlCommand(cmd, dbMySQLConnection)
                        objMySQLCommand.Parameters.AddWithValue("@vmInfrastructureID", If(vmInfrastructureID, ""))
                        objMySQLCommand.Parameters.AddWithValue("@vmInstanceUUID", If(vmInstanceUUID, ""))
                        objMySQLCommand.Parameters.AddWithValue("@NetworkMoref", If(NetworkMoref, ""))

                        Using adapter As New MySqlDataAdapter()
                            adapter.SelectCommand = objMySQLCommand
                            adapter.Fill(dtResults)

                            If Not IsNothing(dtResults.Tables(0)) Then
                                ' Exit Try here leaves this inner Try and reaches the Return
                                ' Nothing that follows the If block.
                                If dtResults.Tables(0).Rows.Count <> 1 Then Exit Try
                                Dim lRow As DataRow = dtResults.Tables(0).Rows(0)
                                If IsNothing(lRow) Then Exit Try
                                Dim lvmGuestNic As New vmGuestNic
                                lvmGuestNic.vmInfrastructureID = lRow(0).ToString
                                lvmGuestNic.vmInstanceUUID = lRow(1).ToString
                                lvmGuestNic.ID = lRow(2)
                                If Not IsDBNull(lRow(3)) Then
                                    lvmGuestNic.Name = lRow(3).ToString
                                Else
                                    lvmGuestNic.Name = ""
                                End If
                                Dim lConnectedVal As Integer = 0
                                If Not IsDBNull(lRow(4)) Then
                                    lConnectedVal = CInt(lRow(4))
                                End If
                                Select Case lConnectedVal
                                    Case 0
                                        lvmGuestNic.Connected = 0
                                    Case 1
                                        lvmGuestNic.Connected = 1
                                End Select
                                If Not IsDBNull(lRow(5)) Then
                                    lvmGuestNic.IPAddress = lRow(5).ToString
                                Else
                                    lvmGuestNic.IPAddress = ""
                                End If
                                If Not IsDBNull(lRow(6)) Then
                                    lvmGuestNic.IPv6Address = lRow(6).ToString
                                Else
                                    lvmGuestNic.IPv6Address = ""
                                End If
                                If Not IsDBNull(lRow(7)) Then
                                    lvmGuestNic.MacAddress = lRow(7).ToString
                                Else
                                    lvmGuestNic.MacAddress = ""
                                End If
                                If Not IsDBNull(lRow(8)) Then
                                    lvmGuestNic.NetworkName = lRow(8).ToString
                                Else
                                    lvmGuestNic.NetworkName = ""
                                End If
                                If Not IsDBNull(lRow(9)) Then
                                    lvmGuestNic.NICType = lRow(9).ToString
                                Else
                                    lvmGuestNic.NICType = ""
                                End If
                                If Not IsDBNull(lRow(10)) Then
                                    lvmGuestNic.SwitchPort = CInt(lRow(10))
                                Else
                                    lvmGuestNic.SwitchPort = 0
                                End If
                                Return lvmGuestNic
                            Else
                                Return Nothing
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    ' Reported only when DebugDBClass is True.
                    If DebugDBClass = True Then
                        RaiseEvent LogDBError("vmgetInfrastructureNetworkByVirtualInfrastructureIDAndMoref", ex.Message)
                    End If
                    Return Nothing
                End Try
            End If
            ' Shared exit for an unknown database type and for both Exit Try paths.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Sets up state in a fixed order inside one Try that swallows every exception. If an early
    ''' step throws, for example InitReconnectTimer, the later steps are skipped and both timer
    ''' intervals stay unassigned.
    ''' </summary>
    Public Sub New(ByVal QueueTimerInterval As Integer)
        Try
            debuglogFileQueueDataThread = False
            ' With DebugDBClass False, the MySQL lookups above report no errors until it is turned
            ' on.
            DebugDBClass = False
            initDebugEventlog()

            InitReconnectTimer()
            ' Sets the timeout to 30 here regardless of any earlier assignment, so CommandTimeout
            ' starts at 30 after construction.
            _SqlCommandTimeout = 30
            InitDBQueuePerformanceCounter()
            ' One interval drives both the queue timer and the file log data timer.
            mQueueTimerInterval = QueueTimerInterval
            mdbFileLogDataTimerInterval = QueueTimerInterval

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Configures a performance counter on the local machine, named by "."; any exception is
    ''' swallowed and can leave _DBQueueCount only partly configured.
    ''' </summary>
    Public Sub InitDBQueuePerformanceCounter()
        Try
            _DBQueueCount = New PerformanceCounter()
            _DBQueueCount.CategoryName = "Evtelin Security Server"
            _DBQueueCount.CounterName = "Database Queue Count"
            _DBQueueCount.MachineName = "."
            ' ReadOnly False is required before the counter's value can be changed.
            _DBQueueCount.ReadOnly = False
        Catch ex As Exception
        End Try
    End Sub

    Public Sub WritedatatoLogfile(ByVal inEvent As String)

    End Sub

    ''' <summary>
    ''' Registers the event source in the Application log if it is missing, then writes one startup
    ''' entry. Creating a source generally needs administrative rights. Failures are swallowed,
    ''' leaving DebugEventlog unconfigured or without the startup entry.
    ''' </summary>
    Private Sub initDebugEventlog()
        Try
            If Not EventLog.SourceExists("ObtaViaService") Then
                EventLog.CreateEventSource("ObtaViaService", "Application")
            End If

            DebugEventlog.Source = "ObtaViaService"
            DebugEventlog.Log = "Application"
            DebugEventlog.WriteEntry("Debug Eventlog Startet for fgdblogging ", EventLogEntryType.Information)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Wraps Guid.NewGuid; an exception raises LogDBError instead of propagating to the caller.
    ''' </summary>
    Private Function getGuid() As Guid
        Try
            Return Guid.NewGuid
        Catch ex As Exception
            RaiseEvent LogDBError("dbLogsb class getGuid ", ex.Message)

        End Try

    End Function
    ''' <summary>
    ''' Lets other code raise LogDBError with its own routine name and text. Handlers run
    ''' synchronously inside RaiseEvent, and any exception they throw is caught and dropped here.
    ''' With no handlers attached, the call does nothing.
    ''' </summary>
    Public Sub SendErrorMessage(ByVal SubRoutine As String, ByVal Message As String)

        Try
            RaiseEvent LogDBError(SubRoutine, Message)
        Catch ex As Exception

        End Try
    End Sub

End Class
