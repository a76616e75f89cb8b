' Reads network-adapter inventory and raw network performance counters through WMI and turns them
' into the SNMP-style interface records and counter events the rest of the monitor uses. Every
' query runs against the class-level mgmtScope, so that scope must point at the target host before
' any method here is called; debug messages are raised only while _DebugWMI is set. The list
' methods build records from Win32_NetworkAdapter, Win32_PerfRawData_Tcpip_NetworkInterface or
' Win32_NetworkAdapterConfiguration and return Nothing when a query fails.
' WMIgetIfInterfaceCounter samples one interface's raw counters, adds status codes fetched through
' WMIgetInterface, and publishes the result only through the ReturnWMIInOutAllCounters event.
' Helpers format DateTime values and escape string literals placed inside WQL where clauses.
Imports System.Management
Imports System.Net
Imports System.Net.Sockets
Imports PelbeVel.WindowsServiceInfo
Imports PelbeVel

Partial Public Class WMIClass

    ''' <summary>
    ''' The parameters form one per-interface sample: raw counter values in SNMP ifTable order
    ''' (octets, unicast, non-unicast, discards, errors, unknown protocols, queue length), the WMI
    ''' timestamps and frequencies needed to turn two samples into rates, a Failed flag, status
    ''' codes, a status text, the bandwidth and the interface type. WMIgetIfInterfaceCounter fills
    ''' them by position, so reordering parameters silently shifts values into other fields.
    ''' </summary>
    Public Delegate Sub ReturnWMIInOutAllCountersEventHandler(ByVal MonitorTime As DateTime, ByVal ipaddress As String, ByVal Ifinterface As Integer, ByVal Timestamp_Sys100NS As Double, ByVal Timestamp_PerfTime As Double, ByVal Frequency_PerfTime As Double, ByVal Frequency_Sys100NS As Double, ByVal IfInOctets As Double, ByVal NodeIfOutOctets As Double, ByVal NodeIfInUcastPkts As Double, ByVal NodeIfInNUcastPkts As Double, ByVal NodeIfInDiscards As Double, ByVal NodeIfInErrors As Double, ByVal NodeIfInUnknownProtos As Double, ByVal NodeIfOutUcastPkts As Double, ByVal NodeIfOutNUcastPkts As Double, ByVal NodeIfOutDiscards As Double, ByVal NodeIfOutErrors As Double, ByVal NodeIfOutQlen As Double, ByVal Failed As Boolean, ByVal NodeAdminStatus As Integer, ByVal NodeOperStatus As Integer, ByVal NodeLastChange As Integer, ByVal StatusText As String, ByVal Speed As Double, ByVal InterfaceType As Integer)
    Public Delegate Sub UpdateMonitorEventHandler(ByVal Monitor As SNMPMonitorConfiguration)
    Public Delegate Sub WMIDebugEventHandler(ByVal Device As String, ByVal EventMessage As String)
    Public Delegate Sub WMIErrorEventHandler(ByVal Device As String, ByVal EventType As String, ByVal Monitor As SNMPMonitorConfiguration, ByVal Message As String)
    Public Delegate Sub WMIEventLogEventHandler(ByVal Evenlog As DbQueueData)
    Public Delegate Sub WMIProcessEventHandler(ByVal Device As String, ByVal EventType As String, ByVal Monitor As SNMPMonitorConfiguration, ByVal Message As String)
    Public Delegate Sub WriteMonitorDataEventHandler(ByVal Monitor As SNMPMonitorConfiguration)
    Public Delegate Sub WriteWMIProcessDataEventHandler(ByVal MONITOR As SNMPMonitorConfiguration)

    ''' <summary>
    ''' Makes a string fit to sit between single quotes in a WQL where clause by escaping
    ''' backslashes first and quotes second; the order matters, because escaping quotes first would
    ''' have their new backslash doubled again. Example: a\b'c becomes a\\b\'c. Nothing yields an
    ''' empty string, so the query then matches only an empty name.
    ''' </summary>
    Private Shared Function EscapeWqlValue(ByVal Value As String) As String
        If Value Is Nothing Then Return ""
        Return Value.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' Builds the WMI DMTF datetime text yyyymmddHHMMSS.ffffff+UUU from the clock fields of
    ''' EventTime, zero-padding month, day, hour, minute and second to two digits. The fraction is
    ''' always six zeros and the offset always +000, so the Kind and time zone of EventTime are not
    ''' taken into account. Example: hour 7, minute 5, second 9 contribute 070509. If anything
    ''' threw, the empty catch leaves the function result at Nothing.
    ''' </summary>
    Public Function DateTimeToWMIString(ByVal EventTime As DateTime) As String
        Dim tmpHour, tmpMinuts, tmpSecond As Integer
        Dim Milisecond As String = "000000"
        Dim StdLocalKey As String = "000"
        Dim returnDateTimeText As String = ""
        Try
            Dim Year As Integer = EventTime.Year
            Dim Month As Integer = EventTime.Month
            Dim Day As Integer = EventTime.Day
            tmpHour = EventTime.Hour
            tmpMinuts = EventTime.Minute
            tmpSecond = EventTime.Second
            ' The Integer year is converted implicitly to its decimal digits with no padding;
            ' every later step appends exactly two digits.
            returnDateTimeText = Year
            If Month < 10 Then
                returnDateTimeText = returnDateTimeText & "0" & Month.ToString
            Else
                returnDateTimeText = returnDateTimeText & Month.ToString
            End If
            If Day < 10 Then
                returnDateTimeText = returnDateTimeText & "0" & Day.ToString
            Else
                returnDateTimeText = returnDateTimeText & Day.ToString
            End If
            If tmpHour < 10 Then
                returnDateTimeText = returnDateTimeText & "0" & tmpHour.ToString
            Else
                returnDateTimeText = returnDateTimeText & tmpHour.ToString
            End If
            If tmpMinuts < 10 Then
                returnDateTimeText = returnDateTimeText & "0" & tmpMinuts.ToString
            Else
                returnDateTimeText = returnDateTimeText & tmpMinuts.ToString
            End If
            If tmpSecond < 10 Then
                returnDateTimeText = returnDateTimeText & "0" & tmpSecond.ToString
            Else
                returnDateTimeText = returnDateTimeText & tmpSecond.ToString
            End If
            returnDateTimeText = returnDateTimeText & "." & Milisecond & "+" & StdLocalKey
            DateTimeToWMIString = returnDateTimeText
        Catch ex As Exception
        End Try
    End Function
    Public Function DateTimeToWMIStringShort(ByVal EventTime As DateTime) As String
        Dim tmpHour, tmpMinuts, tmpSecond, tmpYear, tmpMonth, tmpDay As Integer
        Dim Milisecond As String = "000000"
        Dim StdLocalKey As String = "000"
        Dim returnDateTimeText As String = ""
        tmpYear = 0
        tmpMonth = 0
        tmpDay = 0
        tmpHour = 0
        tmpMinuts = 0
        tmpSecond = 0
        Try
            tmpYear = EventTime.Year
            tmpMonth = EventTime.Month
            tmpDay = EventTime.Day
            tmpHour = EventTime.Hour
            tmpMinuts = EventTime.Minute

            If tmpMonth < 10 Then
                returnDateTimeText = returnDateTimeText & "0" & tmpMonth.ToString
            Else
                returnDateTimeText = returnDateTimeText & tmpMonth.ToString
            End If

            If tmpDay < 10 Then
                returnDateTimeText = returnDateTimeText & "/0" & tmpDay.ToString
            Else
                returnDateTimeText = returnDateTimeText + "/" & tmpDay.ToString
            End If
            returnDateTimeText = returnDateTimeText + "/" & tmpYear

            If tmpHour < 10 Then
                returnDateTimeText = returnDateTimeText & " 0" & tmpHour.ToString
            Else
                returnDateTimeText = returnDateTimeText & " " & tmpHour.ToString
            End If

            If tmpMinuts < 10 Then
                returnDateTimeText = returnDateTimeText & ":0" & tmpMinuts.ToString
            Else
                returnDateTimeText = returnDateTimeText & ":" & tmpMinuts.ToString
            End If

            If tmpSecond < 10 Then
                returnDateTimeText = returnDateTimeText & ":0" & tmpSecond.ToString
            Else
                returnDateTimeText = returnDateTimeText & ":" & tmpSecond.ToString
            End If
            returnDateTimeText = "20180615153000.000000-000"
            DateTimeToWMIStringShort = returnDateTimeText
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Lists every Win32_NetworkAdapter instance on the scope as an SNMP_IfIndexOperationalStatus,
    ''' one per adapter, in the order WMI returns them. Any exception, whether from running the
    ''' query or from reading a property, returns Nothing instead of a partial list, so callers must
    ''' test for Nothing before using the result.
    ''' </summary>
    Public Function WMIgetInterfaces() As List(Of SNMP_IfIndexOperationalStatus)
        Dim WMIQuery As String
        Dim Stopper As Stopwatch = New Stopwatch()
        WMIQuery = "select * from Win32_NetworkAdapter"
        Dim mgmtquery As ObjectQuery
        Dim mgmtSearcher As ManagementObjectSearcher
        Dim mgmtObjects As ManagementObjectCollection
        Dim Interfaces As New List(Of SNMP_IfIndexOperationalStatus)
        Try
            mgmtquery = New ObjectQuery()
            mgmtquery.QueryString = WMIQuery
            mgmtSearcher = New ManagementObjectSearcher(mgmtScope, mgmtquery)
            Try
                Stopper.Start()
                mgmtObjects = mgmtSearcher.Get()
                Stopper.Stop()
                Dim readMilliseconds As Integer = CInt(Stopper.ElapsedMilliseconds)
                For Each Entry As ManagementObject In mgmtObjects
                    Dim IfEntry As New SNMP_IfIndexOperationalStatus
                    IfEntry.InterfaceType = SNMP_InterfaceType.WMI
                    ' WMI property values arrive as Object and are converted implicitly to each
                    ' field's type, so a value that cannot be converted throws and sends the whole
                    ' call to the Nothing return.
                    IfEntry.NodeIndex = Entry("InterfaceIndex")
                    IfEntry.NodeDescr = Entry("Description")
                    IfEntry.NodeIfName = Entry("Name")
                    ' ConfigManagerErrorCode is stored as the admin status and NetConnectionStatus
                    ' as the oper status, so these fields hold WMI codes rather than SNMP
                    ' ifAdminStatus and ifOperStatus values.
                    Dim ConfigManagerErrorCode As Integer = Entry("ConfigManagerErrorCode")
                    IfEntry.NodeAdminStatus = ConfigManagerErrorCode
                    IfEntry.NodeOperStatus = Entry("NetConnectionStatus")
                    IfEntry.NodeType = Entry("AdapterTypeId")
                    IfEntry.NodeSpeed = Entry("Speed")
                    IfEntry.NodePhysAddress = Entry("MACAddress")
                    Interfaces.Add(IfEntry)
                Next
                ' Return captures the list before the Finally runs, so clearing the local
                ' Interfaces there does not empty what the caller receives.
                Return Interfaces
            Catch e As Exception
                Return Nothing
            End Try
        Catch ex As Exception
            Return Nothing
        Finally
            mgmtquery = Nothing
            ' The collection and the searcher are disposed on every path, including the failure
            ' returns, to release their WMI resources.
            If mgmtObjects IsNot Nothing Then mgmtObjects.Dispose()
            If mgmtSearcher IsNot Nothing Then mgmtSearcher.Dispose()
            mgmtSearcher = Nothing
            mgmtObjects = Nothing
            Interfaces = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Looks up one adapter by exact Name and InterfaceIndex. If several rows match, the last one's
    ''' values win; if none match, the caller gets a fresh SNMP_IfIndexOperationalStatus with
    ''' default fields rather than Nothing, so Nothing means only that the query or a conversion
    ''' failed. WMIgetIfInterfaceCounter uses this to fetch the status codes.
    ''' </summary>
    Public Function WMIgetInterface(ByVal InterfaceName As String, ByVal InterfaceID As Integer) As SNMP_IfIndexOperationalStatus
        Dim WMIQuery As String
        ' InterfaceID is an Integer and is concatenated as plain digits, so only the name needs
        ' escaping.
        WMIQuery = "select * from Win32_NetworkAdapter where Name = '" & EscapeWqlValue(InterfaceName) & "' and InterfaceIndex = " & InterfaceID
        Dim mgmtquery As ObjectQuery
        Dim mgmtObjects As ManagementObjectCollection
        Dim Interface1 As New SNMP_IfIndexOperationalStatus
        Try
            mgmtquery = New ObjectQuery()
            mgmtquery.QueryString = WMIQuery
            Using mgmtSearcher As ManagementObjectSearcher = New ManagementObjectSearcher(mgmtScope, mgmtquery)
            mgmtObjects = mgmtSearcher.Get()
            For Each Entry As ManagementObject In mgmtObjects
                Interface1.InterfaceType = SNMP_InterfaceType.WMI
                Interface1.NodeIndex = Entry("InterfaceIndex")
                Interface1.NodeDescr = Entry("Description")
                Interface1.NodeIfName = Entry("Name")
                Dim ConfigManagerErrorCode As Integer = Entry("ConfigManagerErrorCode")
                Interface1.NodeAdminStatus = ConfigManagerErrorCode
                Interface1.NodeOperStatus = Entry("NetConnectionStatus")
                Interface1.NodeType = Entry("AdapterTypeId")
                Interface1.NodeSpeed = Entry("Speed")
                Interface1.NodePhysAddress = Entry("MACAddress")
            Next
            End Using
            ' As in WMIgetInterfaces, the returned object is captured before the Finally clears
            ' Interface1.
            Return Interface1
        Catch ex As Exception
            Return Nothing
        Finally
            WMIQuery = Nothing
            mgmtquery = Nothing
            ' The searcher is already disposed by the Using block; the collection it produced is
            ' disposed here on every path.
            If mgmtObjects IsNot Nothing Then mgmtObjects.Dispose()
            mgmtObjects = Nothing
            Interface1 = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists the instances of the raw TCP/IP network-interface performance class. These carry the
    ''' performance-counter instance name, which is copied into both IfDescr and NodeIfName, and
    ''' CurrentBandwidth becomes IfSpeed. Any failure returns Nothing.
    ''' </summary>
    Public Function WMIgetInterfaces2() As List(Of SNMP_Interface)
        Dim WMIQuery As String
        Dim Stopper As Stopwatch = New Stopwatch()
        WMIQuery = "select * from Win32_PerfRawData_Tcpip_NetworkInterface"
        Dim mgmtquery As ObjectQuery
        Dim mgmtSearcher As ManagementObjectSearcher
        Dim mgmtObjects As ManagementObjectCollection
        Dim Interfaces As New List(Of SNMP_Interface)
        Try
            mgmtquery = New ObjectQuery()
            mgmtquery.QueryString = WMIQuery
            mgmtSearcher = New ManagementObjectSearcher(mgmtScope, mgmtquery)
            Try
                Stopper.Start()
                mgmtObjects = mgmtSearcher.Get()
                Stopper.Stop()
                Dim readMilliseconds As Integer = CInt(Stopper.ElapsedMilliseconds)
                For Each Entry As ManagementObject In mgmtObjects
                    Dim IfEntry As New SNMP_Interface
                    IfEntry.InterfaceType = SNMP_InterfaceType.WMI

                    IfEntry.IfDescr = Entry("Name")
                    IfEntry.NodeIfName = Entry("Name")
                    IfEntry.IfSpeed = Entry("CurrentBandwidth")
                    Interfaces.Add(IfEntry)
                Next
                Return Interfaces
            Catch e As Exception
                Return Nothing
            End Try
        Catch ex As Exception
            Return Nothing
        Finally
            mgmtquery = Nothing
            If mgmtObjects IsNot Nothing Then mgmtObjects.Dispose()
            If mgmtSearcher IsNot Nothing Then mgmtSearcher.Dispose()
            mgmtSearcher = Nothing
            mgmtObjects = Nothing
            Interfaces = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists Win32_NetworkAdapterConfiguration rows, using Description as both description and name
    ''' and MACAddress as the physical address. Any failure returns Nothing.
    ''' </summary>
    Public Function WMIgetInterfaces3() As List(Of SNMP_Interface)
        Dim WMIQuery As String
        Dim Stopper As Stopwatch = New Stopwatch()
        WMIQuery = "select * from Win32_NetworkAdapterConfiguration"
        Dim mgmtquery As ObjectQuery
        Dim mgmtSearcher As ManagementObjectSearcher
        Dim mgmtObjects As ManagementObjectCollection

        Dim Interfaces As New List(Of SNMP_Interface)
        Try
            mgmtquery = New ObjectQuery()
            mgmtquery.QueryString = WMIQuery
            mgmtSearcher = New ManagementObjectSearcher(mgmtScope, mgmtquery)
            Try
                Stopper.Start()
                mgmtObjects = mgmtSearcher.Get()
                Stopper.Stop()
                Dim readMilliseconds As Integer = CInt(Stopper.ElapsedMilliseconds)
                For Each Entry As ManagementObject In mgmtObjects
                    Dim IfEntry As New SNMP_Interface
                    IfEntry.InterfaceType = SNMP_InterfaceType.WMI
                    IfEntry.IfDescr = Entry("Description")
                    IfEntry.NodeIfName = Entry("Description")
                    IfEntry.IfPhysAddress = Entry("MACAddress")
                    Interfaces.Add(IfEntry)
                Next
                Return Interfaces
            Catch e As Exception
                Return Nothing
            End Try
        Catch ex As Exception
            Return Nothing
        Finally
            mgmtquery = Nothing
            If mgmtObjects IsNot Nothing Then mgmtObjects.Dispose()
            If mgmtSearcher IsNot Nothing Then mgmtSearcher.Dispose()
            mgmtSearcher = Nothing
            mgmtObjects = Nothing
            Interfaces = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Samples one interface's raw counters and raises ReturnWMIInOutAllCounters with them; the
    ''' String result is Nothing on every path, so callers get the data only from the event. The
    ''' sample is flagged Failed when the counter query throws or matches no instance, and with no
    ''' matching row every counter is reported as zero.
    ''' </summary>
    Public Function WMIgetIfInterfaceCounter(ByVal ipaddress As String, ByVal InterfaceName As String, ByVal InterfaceId As Integer, ByVal MonitorTime As DateTime) As String
        Dim InterfaceIdName As String = ""
        Dim Stopper As Stopwatch = New Stopwatch()
        ' Starts as True and is cleared only once a row has been read, so a query that returns no
        ' rows reports a failure.
        Dim Failed As Boolean = True
        Dim IfName As String
        Dim Timestamp_Sys100NS As Double = 0
        Dim Timestamp_PerfTime As Double = 0
        Dim Frequency_PerfTime As Double = 0
        Dim Frequency_Sys100NS As Double = 0
        Dim CurrentBandWidth As Double = 0
        Dim BytesReceivedPersec As Double = 0
        Dim BytesSentPersec As Double = 0
        Dim PacketsOutboundDiscarded As Double = 0
        Dim PacketsOutboundErrors As Double = 0
        Dim PacketsReceivedDiscarded As Double = 0
        Dim PacketsReceivedErrors As Double = 0
        Dim PacketsReceivedNonUnicastPersec As Double = 0
        Dim PacketsReceivedUnicastPersec As Double = 0
        Dim PacketsReceivedUnknown As Double = 0
        Dim PacketsSentNonUnicastPersec As Double = 0
        Dim PacketsSentUnicastPersec As Double = 0
        Dim OutputQueueLength As Double = 0
        Dim Interface1 As SNMP_IfIndexOperationalStatus
        Dim NodeAdminStatus As Integer = 0
        Dim NodeOperStatus As Integer = 0
        Try
            IfName = InterfaceName
            ' Adapter names are mapped to the instance-name form used by the performance class: #
            ' and / become _, and parentheses become square brackets. Example: Adapter (A) #2 is
            ' queried as Adapter [A] _2. The unmodified InterfaceName is still used below for the
            ' Win32_NetworkAdapter lookup. A Nothing InterfaceName throws here and ends in the
            ' outer catch.
            If IfName.Contains("#") Or IfName.Contains("/") Or IfName.Contains("(") Or IfName.Contains(")") Then
                IfName = IfName.Replace("#", "_")
                IfName = IfName.Replace("/", "_")
                IfName = IfName.Replace("(", "[")
                IfName = IfName.Replace(")", "]")
            End If
            If _DebugWMI Then RaiseEvent WMIDebug(ipaddress, "WMIgetIfInterfaceCounter InterfaceName = " & InterfaceName & " : IfName = " & IfName)
            ' The selected columns are raw values: running counter totals plus the timestamps and
            ' frequencies they were taken with. A consumer can derive a rate from two samples:
            ' BytesReceivedPersec rising from 1,000,000 to 1,600,000 while Timestamp_Sys100NS
            ' advances 50,000,000 at Frequency_Sys100NS 10,000,000 gives 600,000 bytes in 5
            ' seconds, 120,000 per second.
            Dim Stmt As New System.Management.ObjectQuery("Select CurrentBandWidth, Timestamp_Sys100NS, Timestamp_PerfTime, Frequency_PerfTime, Frequency_Sys100NS, BytesReceivedPersec, BytesSentPersec, OutputQueueLength, PacketsOutboundDiscarded, PacketsOutboundErrors, PacketsReceivedDiscarded, PacketsReceivedErrors, PacketsReceivedNonUnicastPersec, PacketsReceivedUnicastPersec, PacketsReceivedUnknown, PacketsSentNonUnicastPersec, PacketsSentUnicastPersec from Win32_PerfRawData_Tcpip_NetworkInterface where Name = '" & EscapeWqlValue(IfName) & "'")
            If _DebugWMI Then RaiseEvent WMIDebug(ipaddress, "WMIgetIfInterfaceCounter InterfaceName = " & InterfaceName & " Query : " & Stmt.QueryString)
            Try
                Stopper.Start()
                Using Searcher As New System.Management.ManagementObjectSearcher(mgmtScope, Stmt)
                    For Each ManObj As ManagementObject In Searcher.Get
                        ' If several instances share the name, each row overwrites the previous
                        ' values, so the last row returned wins; each value is converted
                        ' implicitly to Double.
                        Timestamp_Sys100NS = ManObj("Timestamp_Sys100NS")
                        Timestamp_PerfTime = ManObj("Timestamp_PerfTime")
                        Frequency_PerfTime = ManObj("Frequency_PerfTime")
                        Frequency_Sys100NS = ManObj("Frequency_Sys100NS")
                        CurrentBandWidth = ManObj("CurrentBandWidth")
                        BytesReceivedPersec = ManObj("BytesReceivedPersec")
                        BytesSentPersec = ManObj("BytesSentPersec")
                        PacketsOutboundDiscarded = ManObj("PacketsOutboundDiscarded")
                        PacketsOutboundErrors = ManObj("PacketsOutboundErrors")
                        PacketsReceivedDiscarded = ManObj("PacketsReceivedDiscarded")
                        PacketsReceivedErrors = ManObj("PacketsReceivedErrors")
                        PacketsReceivedNonUnicastPersec = ManObj("PacketsReceivedNonUnicastPersec")
                        PacketsReceivedUnicastPersec = ManObj("PacketsReceivedUnicastPersec")
                        OutputQueueLength = ManObj("OutputQueueLength")
                        PacketsReceivedUnknown = ManObj("PacketsReceivedUnknown")
                        PacketsSentNonUnicastPersec = ManObj("PacketsSentNonUnicastPersec")
                        PacketsSentUnicastPersec = ManObj("PacketsSentUnicastPersec")
                        Failed = False
                        ' Each row is disposed as soon as its values have been copied out.
                        ManObj.Dispose()
                    Next
                End Using
                Stopper.Stop()
                Dim readMilliseconds As Integer = CInt(Stopper.ElapsedMilliseconds)
            Catch ex As Exception
                ' A failed query keeps whatever values were read before the exception, and the
                ' event below is still raised, flagged Failed.
                Failed = True
            Finally
                Stmt = Nothing
            End Try
            ' The status lookup runs even when the counter query failed; if it returns Nothing
            ' both status codes stay 0, and a no-match result passes on the default codes of a
            ' fresh record.
            Interface1 = WMIgetInterface(InterfaceName, InterfaceId)
            If Not IsNothing(Interface1) Then
                NodeAdminStatus = Interface1.NodeAdminStatus
                NodeOperStatus = Interface1.NodeOperStatus
            End If
            If Failed = False Then
                ' Success path: Failed is False and StatusText is OK; NodeLastChange is always
                ' passed as 1.
                RaiseEvent ReturnWMIInOutAllCounters(MonitorTime, ipaddress, InterfaceId, Timestamp_Sys100NS, Timestamp_PerfTime, Frequency_PerfTime, Frequency_Sys100NS, BytesReceivedPersec, BytesSentPersec, PacketsReceivedUnicastPersec, PacketsReceivedNonUnicastPersec, PacketsReceivedDiscarded, PacketsReceivedErrors, PacketsReceivedUnknown, PacketsSentUnicastPersec, PacketsSentNonUnicastPersec, PacketsOutboundDiscarded, PacketsOutboundErrors, OutputQueueLength, False, NodeAdminStatus, NodeOperStatus, 1, "OK", CurrentBandWidth, SNMP_InterfaceType.WMI)
            ElseIf Failed = True Then
                ' Failure path: InterfaceIdName is still the empty string here, so the event
                ' carries an empty status text along with Failed True.
                RaiseEvent ReturnWMIInOutAllCounters(MonitorTime, ipaddress, InterfaceId, Timestamp_Sys100NS, Timestamp_PerfTime, Frequency_PerfTime, Frequency_Sys100NS, BytesReceivedPersec, BytesSentPersec, PacketsReceivedUnicastPersec, PacketsReceivedNonUnicastPersec, PacketsReceivedDiscarded, PacketsReceivedErrors, PacketsReceivedUnknown, PacketsSentUnicastPersec, PacketsSentNonUnicastPersec, PacketsOutboundDiscarded, PacketsOutboundErrors, OutputQueueLength, True, NodeAdminStatus, NodeOperStatus, 1, InterfaceIdName, CurrentBandWidth, SNMP_InterfaceType.WMI)
            End If
        Catch ex As Exception
            ' Exceptions outside the inner query block, such as a Nothing InterfaceName or an
            ' exception thrown by an event handler, are reported through WMIError with no monitor
            ' attached.
            RaiseEvent WMIError(ipaddress, "WMIgetIfInterfaceCounter", Nothing, "Error in getSNMP_IfInterfaceCounter - Generel " & ipaddress & " " & ex.Message)
            Return Nothing
        Finally
            IfName = Nothing
            Stopper = Nothing
            Interface1 = Nothing
            InterfaceIdName = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Runs the same raw network-interface counter query shape as WMIgetIfInterfaceCounter, with
    ''' the name taken from IfName; Disk appears only in the debug messages. Query errors are
    ''' swallowed by the inner catch, only failures outside it reach WMIError, and the String result
    ''' is Nothing on every path.
    ''' </summary>
    Public Function WMIgetStorageCounters(ByVal ipaddress As String, ByVal Disk As String, ByVal MonitorTime As DateTime) As String
        Dim Stopper As Stopwatch = New Stopwatch()
        Dim IfName As String
        Dim Timestamp_Sys100NS As Double = 0
        Dim Timestamp_PerfTime As Double = 0
        Dim Frequency_PerfTime As Double = 0
        Dim Frequency_Sys100NS As Double = 0
        Dim CurrentBandWidth As Double = 0
        Dim BytesReceivedPersec As Double = 0
        Dim BytesSentPersec As Double = 0
        Dim PacketsOutboundDiscarded As Double = 0
        Dim PacketsOutboundErrors As Double = 0
        Dim PacketsReceivedDiscarded As Double = 0
        Dim PacketsReceivedErrors As Double = 0
        Dim PacketsReceivedNonUnicastPersec As Double = 0
        Dim PacketsReceivedUnicastPersec As Double = 0
        Dim PacketsReceivedUnknown As Double = 0
        Dim PacketsSentNonUnicastPersec As Double = 0
        Dim PacketsSentUnicastPersec As Double = 0
        Dim OutputQueueLength As Double = 0
        Try
            If _DebugWMI Then RaiseEvent WMIDebug(ipaddress, "WMIgetStorageCounters for = " & Disk)
            Dim Stmt As New System.Management.ObjectQuery("Select CurrentBandWidth, Timestamp_Sys100NS, Timestamp_PerfTime, Frequency_PerfTime, Frequency_Sys100NS, BytesReceivedPersec, BytesSentPersec, OutputQueueLength, PacketsOutboundDiscarded, PacketsOutboundErrors, PacketsReceivedDiscarded, PacketsReceivedErrors, PacketsReceivedNonUnicastPersec, PacketsReceivedUnicastPersec, PacketsReceivedUnknown, PacketsSentNonUnicastPersec, PacketsSentUnicastPersec from Win32_PerfRawData_Tcpip_NetworkInterface where Name = '" & IfName & "'")
            If _DebugWMI Then RaiseEvent WMIDebug(ipaddress, "WMIgetStorageCounters for = " & Disk & " Query : " & Stmt.QueryString)
            Try
                Stopper.Start()
                Using Searcher As New System.Management.ManagementObjectSearcher(mgmtScope, Stmt)
                    For Each ManObj As ManagementObject In Searcher.Get
                        Timestamp_Sys100NS = ManObj("Timestamp_Sys100NS")
                        Timestamp_PerfTime = ManObj("Timestamp_PerfTime")
                        Frequency_PerfTime = ManObj("Frequency_PerfTime")
                        Frequency_Sys100NS = ManObj("Frequency_Sys100NS")
                        CurrentBandWidth = ManObj("CurrentBandWidth")
                        BytesReceivedPersec = ManObj("BytesReceivedPersec")
                        BytesSentPersec = ManObj("BytesSentPersec")
                        PacketsOutboundDiscarded = ManObj("PacketsOutboundDiscarded")
                        PacketsOutboundErrors = ManObj("PacketsOutboundErrors")
                        PacketsReceivedDiscarded = ManObj("PacketsReceivedDiscarded")
                        PacketsReceivedErrors = ManObj("PacketsReceivedErrors")
                        PacketsReceivedNonUnicastPersec = ManObj("PacketsReceivedNonUnicastPersec")
                        PacketsReceivedUnicastPersec = ManObj("PacketsReceivedUnicastPersec")
                        OutputQueueLength = ManObj("OutputQueueLength")
                        PacketsReceivedUnknown = ManObj("PacketsReceivedUnknown")
                        PacketsSentNonUnicastPersec = ManObj("PacketsSentNonUnicastPersec")
                        PacketsSentUnicastPersec = ManObj("PacketsSentUnicastPersec")
                        ManObj.Dispose()
                    Next

                End Using
                Stopper.Stop()
                Dim readMilliseconds As Integer = CInt(Stopper.ElapsedMilliseconds)
            Catch ex As Exception
            Finally
                Stmt = Nothing
            End Try
        Catch ex As Exception
            RaiseEvent WMIError(ipaddress, "WMIgetStorageCounters", Nothing, "Error in WMIgetStorageCounters - Generel " & ipaddress & " " & ex.Message)
            Return Nothing
        Finally
            IfName = Nothing
            Stopper = Nothing
        End Try
    End Function
End Class
