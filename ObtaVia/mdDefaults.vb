' Holds shared, process-wide server state and a set of helpers used across the program. The
' helpers append to the server log file, load and save the host allow and deny lists as XML,
' resolve names and addresses, turn counter readings into deltas and rates, look up devices in
' mdConfig.mHostObject and write report files. Most failures are caught where they happen: subs
' raise ServerError with the routine name and message, and functions return Nothing, 0, an empty
' string or a marker value. The host checks read the lists that the Load routines store in
' mdConfig, so those loads need to run first.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets ' Added for IP Address family check
Imports System.IO
Imports ObtaVia.mdConfig
Imports ObtaVia.mdDefaults
Imports System.Xml.Serialization
Imports NSSWRemoteFileGenerel
Imports LiteDB
Imports System.Management
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Text
Imports PelbeVel
Imports nsvmware
Imports FGSchedule
Imports System.IO.Compression


Module mdDefaults

    ''' <summary>
    ''' The catch blocks in this module raise this event with the routine name and the exception
    ''' message. Some routines also raise it for plain status text, such as a found local address or
    ''' the drive space state, so listeners receive more than errors.
    ''' </summary>
    Public Event ServerError(ByVal SubRoutine As String, ByVal message As String)
    Public DebugSyslogEvents As Boolean
    Public DebugStatisticsEvents As Boolean
    Public DebuglogFileQueueDataThread As Boolean

    Public LocalServername As String
    Public ServerStartTime As DateTime
    ''' <summary>
    ''' A FIFO of pending log lines that WriteBufferToFile drains. It is a VB Collection, so it is
    ''' 1-based, and it must be created before that sub runs.
    ''' </summary>
    Public SysFileBuffer As Collection
    Public defServerLogfileFoler As String
    Public defServerProfileFolder As String
    Public defServerErrorFileFolder As String
    Public defServerTransferFolder As String
    Public defTCPSyslogPort As Integer
    Public defUDPSyslogPort As Integer
    Public defSMSServerIP As String
    Public defSMSServerPort As Integer
    Public defSMSServerType As String
    Public SysTimeStorageMessages() As Long
    Public DebugNetworkDiscoveryInformation As Boolean
    Public DebugChartCache As Boolean

    ''' <summary>
    ''' These instances are created when the module is first used and are shared by every caller in
    ''' the process.
    ''' </summary>
    Public mStatistics As New Statistics
    Public RemoteProg As New remote
    Public RemoteTest As New remote
    Public TCPSyslog1 As New TCPSyslog
    Public BuildXML As New BuildRemoteXML
    Public RemotePort As Integer
    Public RemoteMgtPort As Integer
    Public LocalDBAvailable As Boolean
    Public ServerDBlog As logging.LogDB
    Public RemoteFileSystem As RemoteFileClass
    Public DriveArray As ArrayList
    Public ServerDriveSpaceAlert As DriveSpaceThreshold
    Public _Waittime As Integer
    Public EventCollection As New Collection
    Public NotificationCollection As New PelbeVel.NotificationSettingsCollection
    Public NetworkScannerList As New List(Of netScannerClass)
    Public HostCollection As New Hashtable

    Public RemoteServerCollection As New Hashtable

    Public DeviceTypeCollection As New mDeviceTypesCollection
    Public syseventlog As New EventLog
    Public DebugEventlog As New EventLog
    Public SyslogInputQueue As New syslogInputQueueClass
    Public IPSecurityMessageEventCollection As New PelbeVel.StatisticsActionCollection
    Public VirtualInfrastructureConnections As New vmInfrastructureConnections

    ''' <summary>
    ''' The members have explicit values, so stored integers keep their meaning. Reordering the
    ''' members or changing their values would change what existing numbers decode to.
    ''' </summary>
    Public Enum EventActionType As Integer
        EMAIL = 0
        NETMESSAGE = 1
        SYSLOG = 2
        SNMPTRAP = 3
        INTERNALEVENT = 4
    End Enum

    ''' <summary>
    ''' Registers the event source under the Application log when it is missing, then binds
    ''' DebugEventlog to it. Creating a source needs administrative rights. If the check or the
    ''' creation fails, ServerError is raised and DebugEventlog is left without a source.
    ''' </summary>
    Public Sub initDebugEventlog()
        Try
            If EventLog.SourceExists("ObtaViaService") = False Then
                EventLog.CreateEventSource("ObtaViaService", "Application")
            End If
            DebugEventlog.Source = "ObtaViaService"
            DebugEventlog.Log = "Application"
        Catch ex As Exception
            RaiseEvent ServerError("initDebugEventLog ", ex.Message)
        End Try
    End Sub

    Public Sub InitPerformanceCounters()
        Try
            ' An existing category is deleted first because CreatePerformanceCounterCategories
            ' only builds the category when it is absent. Deleting it makes the counters get
            ' defined again from the current list each time this runs.
            If PerformanceCounterCategory.Exists("Evtelin Security Server") Then
                PerformanceCounterCategory.Delete("Evtelin Security Server")
                CreatePerformanceCounterCategories()
            Else
                CreatePerformanceCounterCategories()
            End If

        Catch ex As Exception
            RaiseEvent ServerError("InitPerformanceCounters", ex.Message.ToString)
        End Try
    End Sub

    Public Sub CreatePerformanceCounterCategories()
        Try
            If PerformanceCounterCategory.Exists("Evtelin Security Server") = False Then
                Dim syslogQueueCounter As New CounterCreationData("Syslog Queue Count", "Total Messages in Queue", PerformanceCounterType.NumberOfItems64)
                Dim syslogQueueAverageCount As New CounterCreationData("Syslog Queue Avg", "Avg Messages sec", PerformanceCounterType.AverageCount64)
                Dim syslogQueueAverageBase As New CounterCreationData("Syslog Queue Avg Base", "Avg Messages sec Base", PerformanceCounterType.AverageBase)
                Dim syslogDatabaseQueueCounter As New CounterCreationData("Database Queue Count", "Total Messages in Database Queue", PerformanceCounterType.NumberOfItems64)
                Dim syslogLogFileQueueCounter As New CounterCreationData("Log file Queue Count", "Total Messages in Log file Queue", PerformanceCounterType.NumberOfItems64)

                Dim CounterCollection As New CounterCreationDataCollection
                CounterCollection.Add(syslogQueueCounter)
                ' An AverageCount64 counter needs its AverageBase counter placed directly after it
                ' in the collection. The order of these Add calls keeps that pairing, so never
                ' insert another counter between them.
                CounterCollection.Add(syslogQueueAverageCount)
                CounterCollection.Add(syslogQueueAverageBase)
                CounterCollection.Add(syslogDatabaseQueueCounter)
                CounterCollection.Add(syslogLogFileQueueCounter)
                ' With a single-instance category, each counter holds one value for the whole
                ' machine rather than one per instance.
                PerformanceCounterCategory.Create("Evtelin Security Server", "Evtelin Performance Counters", PerformanceCounterCategoryType.SingleInstance, CounterCollection)

                ' Frees the counter library's shared state after the category change, so later
                ' PerformanceCounter objects in this process work against the new definition.
                PerformanceCounter.CloseSharedResources()
            End If


        Catch ex As Exception
            RaiseEvent ServerError("CreatePerformanceCounterCategories", ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Drains SysFileBuffer into logfile.sys in the configured log folder, appending to the file.
    ''' The count is read once before the loop, so lines added while writing stay buffered for the
    ''' next call. Each pass writes the head item and then removes it, which keeps arrival order.
    ''' The folder value is concatenated directly, so it has to end with a path separator.
    ''' </summary>
    Public Sub WriteBufferToFile()
        Dim i As Integer
        Dim count As Integer
        count = SysFileBuffer.Count

        Dim f As FileStream = Nothing
        Try
            f = New FileStream(mdConfig.ServerConfiguration.DefLogFileFolder & "logfile.sys", FileMode.Append, FileAccess.Write)
            Dim s As New StreamWriter(f)
            ' If opening the file fails, nothing is removed from the buffer. If a write throws
            ' partway through, the lines already written have been removed and the rest stay in
            ' the buffer.
            For i = 1 To count
                s.WriteLine(SysFileBuffer.Item(1))
                SysFileBuffer.Remove(1)
                ' Flushing after each line means that lines already taken out of the buffer do not
                ' wait in the writer's memory while the loop continues.
                s.Flush()
            Next
            s.Close()
            f.Close()
        Catch ex As Exception
            RaiseEvent ServerError("WriteBufferToFile", ex.Message)
            ' Only the FileStream is closed on failure, which releases the file so the next call
            ' can open it again.
            If Not IsNothing(f) Then
                f.Close()
                f = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Appends data as a single line to the same logfile.sys, bypassing SysFileBuffer. It opens and
    ''' closes the file on every call, so its lines land between buffered lines in whatever order
    ''' the calls happen.
    ''' </summary>
    Public Sub WriteToFile(ByVal inDevice As String, ByVal data As String)
        Dim f As FileStream = Nothing
        Try
            f = New FileStream(mdConfig.ServerConfiguration.DefLogFileFolder & "logfile.sys", FileMode.Append, FileAccess.Write)
            Dim s As New StreamWriter(f)
            s.WriteLine(data)
            s.Flush()
            s.Close()
            f.Close()
        Catch ex As Exception
            RaiseEvent ServerError("WriteToFile", ex.Message)

            If Not IsNothing(f) Then
                f.Close()
                f = Nothing
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Returns True when any entry of mdConfig.GrantedHosts has an IPAddress equal to the given
    ''' string. This is exact string equality, so an address and a host name for that same address
    ''' do not match. Any exception, including one from a list that was never loaded, gives False.
    ''' </summary>
    Public Function checkGrantedHost(ByVal hostname As String) As Boolean

        Try
            Dim query = From g In mdConfig.GrantedHosts Where g.IPAddress = hostname
            Dim GrantedDeviceList = query.ToList()
            If Not IsNothing(GrantedDeviceList) Then
                If GrantedDeviceList.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False

        End Try

    End Function
    ''' <summary>
    ''' Leaves the membership test to the Exist method of mdConfig.notGrantedHosts. If that throws,
    ''' for example when no list has been loaded, the empty catch lets the function end with the
    ''' Boolean default False.
    ''' </summary>
    Public Function checkNotGrantedHost(ByVal hostname As String) As Boolean

        Try
            If mdConfig.notGrantedHosts.Exist(hostname) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Reads a NotGrantedDeviceCollection from the XML file and replaces mdConfig.notGrantedHosts
    ''' with it as a whole. If the file is missing or cannot be deserialized, ServerError is raised
    ''' and the list held before stays in place. The path is passed ByRef but is never assigned.
    ''' </summary>
    Public Sub LoadNotGrantedHosts(ByRef mypath As String)


        Try
            Dim readXML As XmlSerializer = New XmlSerializer(GetType(NotGrantedDeviceCollection))

            Using reader As New System.IO.FileStream(mypath, FileMode.Open)
                Dim data As NotGrantedDeviceCollection = DirectCast(readXML.Deserialize(reader), NotGrantedDeviceCollection)
                mdConfig.notGrantedHosts = data
            End Using
            readXML = Nothing

        Catch ex As Exception
            RaiseEvent ServerError("LoadNotGrantedHosts", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Follows the same pattern for the statistics action collection, but checks for the file first
    ''' and reports a missing file through ServerError. The shared collection is replaced only after
    ''' a complete successful read.
    ''' </summary>
    Public Sub LoadIPSecurityList(ByRef mypath As String)

        Try
            If File.Exists(mypath) Then
                Dim readXML As XmlSerializer = New XmlSerializer(GetType(PelbeVel.StatisticsActionCollection))

                Using reader As New System.IO.FileStream(mypath, FileMode.Open)
                    Dim data As PelbeVel.StatisticsActionCollection = DirectCast(readXML.Deserialize(reader), PelbeVel.StatisticsActionCollection)
                    mdDefaults.IPSecurityMessageEventCollection = data

                End Using
                readXML = Nothing
            Else
                RaiseEvent ServerError("LoadIPSecurtyList", "No BleedingEdgeFile found at : " & mypath)
            End If

        Catch ex As Exception
            RaiseEvent ServerError("LoadIPSecurityList", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' FileMode.Create creates the file or truncates it, so the new XML fully replaces the earlier
    ''' content. A failure during serialization can leave a partly written file; it is reported
    ''' through ServerError.
    ''' </summary>
    Public Sub SaveNotGrantedHosts(ByRef mypath As String, ByRef mySettings As NotGrantedDeviceCollection)

        Try
            Dim writeXML As XmlSerializer = New XmlSerializer(GetType(NotGrantedDeviceCollection))

            Using writer As New System.IO.FileStream(mypath, FileMode.Create)
                writeXML.Serialize(writer, mySettings)
            End Using
            writeXML = Nothing

        Catch ex As Exception
            RaiseEvent ServerError("SaveNotGrantedHosts", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills mdConfig.GrantedHosts, the list that checkGrantedHost queries. It uses the same
    ''' serializer type as SaveGrantedHostsList, so files written there read back here.
    ''' </summary>
    Public Sub LoadGrantedHosts(ByRef mypath As String)

        Try
            Dim readXML As XmlSerializer = New XmlSerializer(GetType(List(Of GrantedDeviceClass)))

            Using reader As New System.IO.FileStream(mypath, FileMode.Open)
                Dim data As List(Of GrantedDeviceClass) = DirectCast(readXML.Deserialize(reader), List(Of GrantedDeviceClass))
                mdConfig.GrantedHosts = data
            End Using
            readXML = Nothing

        Catch ex As Exception
            RaiseEvent ServerError("LoadGrantedHosts", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is the counterpart of LoadGrantedHosts. It serializes the same List(Of
    ''' GrantedDeviceClass) type so its file loads back unchanged.
    ''' </summary>
    Public Sub SaveGrantedHostsList(ByRef mypath As String, ByRef mySettings As List(Of GrantedDeviceClass))

        Try
            Dim writeXML As XmlSerializer = New XmlSerializer(GetType(List(Of GrantedDeviceClass)))

            Using writer As New System.IO.FileStream(mypath, FileMode.Create)
                writeXML.Serialize(writer, mySettings)
            End Using
            writeXML = Nothing

        Catch ex As Exception
            RaiseEvent ServerError("SaveGrantedHosts", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Serializes the GrantedDeviceCollection type, not the List(Of GrantedDeviceClass) type that
    ''' LoadGrantedHosts reads. It reports errors under the same routine name as
    ''' SaveGrantedHostsList.
    ''' </summary>
    Public Sub SaveGrantedHosts_old(ByRef mypath As String, ByRef mySettings As GrantedDeviceCollection)

        Try
            Dim writeXML As XmlSerializer = New XmlSerializer(GetType(GrantedDeviceCollection))

            Using writer As New System.IO.FileStream(mypath, FileMode.Create)
                writeXML.Serialize(writer, mySettings)
            End Using
            writeXML = Nothing

        Catch ex As Exception
            RaiseEvent ServerError("SaveGrantedHosts", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Prepares text for a single-quoted SQL literal by doubling every apostrophe, and replaces
    ''' each double quote with the entity &amp;#34;. For example, it's "x" becomes it''s
    ''' &amp;#34;x&amp;#34;. Any exception returns an empty string.
    ''' </summary>
    Public Function CheckSQLStr(ByVal inString As String) As String
        Try
            Dim newstring As String

            newstring = Replace(inString, "'", "''")
            newstring = Replace(newstring, Chr(34), "&#34;")

            Return newstring
        Catch ex As Exception
            Return ""
        End Try


    End Function

    Public Function getAlertGuid() As Guid
        Try
            ' Each call returns a new random GUID.
            Return Guid.NewGuid()
        Catch ex As Exception
            RaiseEvent ServerError("getAlertGuid", ex.Message)
        End Try
    End Function
    Public Function getGuid() As Guid
        Try
            Return Guid.NewGuid()
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Resolves this machine's own host name and returns the first IPv4 address in the order DNS
    ''' lists them, skipping IPv6 entries. The found address is also reported through ServerError as
    ''' a status message. If there is no IPv4 address, the loop ends and the function returns
    ''' Nothing, just as it does on a lookup failure.
    ''' </summary>
    Public Function getLocalIPAddress() As IPAddress
        Try
            Dim host As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)
            For Each ip As IPAddress In host.AddressList
                If ip.AddressFamily = AddressFamily.InterNetwork Then
                    RaiseEvent ServerError("getLocalIPAddress", "Found IP " + ip.ToString())
                    Return ip
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Applies the same first-IPv4 rule to any name and returns the text form, such as
    ''' 192.168.1.10. A name that resolves only to IPv6 addresses gives Nothing.
    ''' </summary>
    Public Function getIPaddress(ByVal DNSName As String) As String
        Try
            Dim host As IPHostEntry = Dns.GetHostEntry(DNSName)
            For Each ip As IPAddress In host.AddressList
                If ip.AddressFamily = AddressFamily.InterNetwork Then
                    Return ip.ToString()
                End If
            Next
            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Builds a multi-line plain-text report of a forward lookup. It lists the host name, every
    ''' address of any family, then the aliases or a line saying there are none. A lookup error
    ''' returns Nothing instead of report text, so callers need to handle both results.
    ''' </summary>
    Public Function getAllIPaddresses(ByVal DNSName As String) As String
        Try
            Dim myString As New StringWriter
            Dim myHostEntry As IPHostEntry = Dns.GetHostEntry(DNSName)
            Dim ip As IPAddress = Nothing
            If myHostEntry.AddressList.Length > 0 Then
                myString.WriteLine("IP Address for " & DNSName)
                myString.WriteLine("")
                myString.WriteLine("Hostname " & myHostEntry.HostName)
                myString.WriteLine("")
                myString.WriteLine("IP Addresses")
                myString.WriteLine("")
                For Each ip In myHostEntry.AddressList
                    myString.WriteLine(ip.ToString())


                Next
                myString.WriteLine("")

                If myHostEntry.Aliases.Length > 0 Then
                    myString.WriteLine("IP Aliases")
                    myString.WriteLine("")
                    For Each aliword In myHostEntry.Aliases
                        myString.WriteLine(aliword)
                    Next
                Else
                    myString.WriteLine("No Alias IP Address Data for this DNS Name")
                End If
            Else
                myString.WriteLine("Error No Data for this DNS Name : " & DNSName)
            End If

            getAllIPaddresses = myString.ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every address the lookup returns, numbered from 0, as "Address 0" followed by two
    ''' spaces and the address. No alias section is written, and errors return Nothing.
    ''' </summary>
    Public Function getAllIPReportByIPAddress(ByVal IPAddress As String) As String
        Try
            Dim myString As New StringWriter
            Dim myHostEntry As IPHostEntry = Dns.GetHostEntry(IPAddress)
            Dim ip As System.Net.IPAddress = Nothing

            myString.WriteLine("IP Address Report for " & IPAddress)
            myString.WriteLine("")
            myString.WriteLine("Hostnames")


            For i = 0 To myHostEntry.AddressList.Length - 1
                myString.WriteLine("Address " & i & "  " & myHostEntry.AddressList(i).ToString())
            Next
            getAllIPReportByIPAddress = myString.ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a reverse lookup report in which each stage has its own Try. A failed lookup writes
    ''' "No Hostname retrieved !" and returns only that text. A MAC lookup failure stops the address
    ''' list at that point, but the alias section still follows. Only an unexpected error replaces
    ''' the whole result with the exception message.
    ''' </summary>
    Public Function getAllDNSNames(ByVal IPAddress As String) As String
        Dim myString As New StringWriter
        Try

            Dim myHostEntry As IPHostEntry = Nothing
            Dim MyMac As New MacClass

            Try
                myHostEntry = Dns.GetHostByAddress(IPAddress)
            Catch ex As Exception
                myString.WriteLine("No Hostname retrieved !")
            End Try

            If Not IsNothing(myHostEntry) Then
                If myHostEntry.AddressList.Length > 0 Then

                    myString.WriteLine("Hostname " & myHostEntry.HostName)
                    myString.WriteLine("")
                    myString.WriteLine("IP Addresses ")
                    myString.WriteLine("")
                    Try
                        For i = 0 To myHostEntry.AddressList.Length - 1
                            ' Each address line is followed by a line holding that address's MAC
                            ' as a hex string from MacClass.
                            myString.WriteLine(myHostEntry.AddressList(i).ToString())
                            'get Mac address
                            myString.WriteLine(MyMac.GetMACStringHex(MyMac.GetMacAddress(myHostEntry.AddressList(i).ToString)))
                        Next
                    Catch ex As Exception
                        myString.WriteLine("Error when getting mac address")
                    End Try
                    myString.WriteLine("")
                    If myHostEntry.Aliases.Length > 0 Then
                        myString.WriteLine("IP Aliases")
                        myString.WriteLine("")
                        For i = 0 To myHostEntry.Aliases.Length - 1
                            myString.WriteLine(myHostEntry.Aliases(i).ToString())
                        Next
                    Else
                        myString.WriteLine("No Alias DNS for this IP Address")
                    End If
                Else
                    myString.WriteLine("No DNS Data for this IP Address : " & IPAddress)
                End If
            End If
            getAllDNSNames = myString.ToString
        Catch ex As Exception
            getAllDNSNames = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Returns the host name from the lookup. Any failure returns an empty string, and both catch
    ''' branches behave the same way, so callers cannot tell a socket error from other errors.
    ''' </summary>
    Public Function getDNSName(ByVal IPAddress As String) As String
        Try
            Dim myHostEntry As IPHostEntry = Dns.GetHostEntry(IPAddress)
            If Not IsNothing(myHostEntry) Then
                Return myHostEntry.HostName
            End If
        Catch ex As SocketException
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Asks MacClass for the MAC text of the address and turns an empty result into Nothing. Errors
    ''' go to ServerDBLogErrorHandler rather than to the ServerError event, and they also return
    ''' Nothing.
    ''' </summary>
    Public Function getMacAddress(ByVal IPAddress As String) As String
        Dim MacAddress As String
        Try
            Dim MyMac As New MacClass
            MacAddress = MyMac.GetMACStringHex(MyMac.GetMacAddress(IPAddress))
            If MacAddress <> "" Then
                getMacAddress = MacAddress
            Else
                Return Nothing

            End If

        Catch ex As Exception
            ServerDBLogErrorHandler.ServerDBLog_ErrorHandler("Error in getMacaddress", ex.Message)
            Return Nothing
        End Try

    End Function

    Public Function INET_ATON(ByVal ipaddress As String) As Long
        Try
            Dim lngval As Double
            Dim sVals() As String

            sVals = Split(ipaddress, ".")
            ' UBound 3 means the split produced exactly four parts.
            If UBound(sVals) = 3 Then
                lngval = CDbl(sVals(0)) * (256 ^ 3) + CDbl(sVals(1)) * (256 ^ 2) + CDbl(sVals(2)) * (256 ^ 1) + CDbl(sVals(3))
                INET_ATON = lngval
            Else
                INET_ATON = 0
            End If
        Catch ex As Exception
            INET_ATON = -1
        End Try

    End Function
    ''' <summary>
    ''' Reverses INET_ATON. For each of the four positions, it divides by 256^(4-n), keeps the whole
    ''' part as the octet and subtracts that amount. For example, 167772161 gives 10, and the
    ''' remainder 1 then gives 0, 0 and 1, so the result is 10.0.0.1. An input of 2^32 or more makes
    ''' the first octet exceed 255, and the raised error is returned as the text -1.
    ''' </summary>
    Public Function INET_NTOA(ByVal Longip As Long) As String
        Try
            Dim sdotIp As String, lCurrent As Long, iCount As Integer
            sdotIp = ""

            For iCount = 1 To 4
                lCurrent = Int(Longip / (256 ^ (4 - iCount)))
                Longip = Longip - lCurrent * (256 ^ (4 - iCount))
                If lCurrent > 255 Then
                    Err.Raise(&H80040001)
                End If
                If iCount = 1 Then
                    ' The Long octet is converted implicitly into the start of the dotted string.
                    sdotIp = lCurrent
                Else
                    sdotIp = sdotIp & "." & lCurrent
                End If
            Next
            INET_NTOA = sdotIp
        Catch ex As Exception

            INET_NTOA = "-1"
        End Try
    End Function

    ''' <summary>
    ''' Creates the file or overwrites it with Text followed by a line break. It does not append.
    ''' </summary>
    Public Sub WriteTextToFile(ByVal Text As String, ByVal Filename As String)
        Try
            Using writeFile As New StreamWriter(Filename)
                writeFile.WriteLine(Text)
            End Using
        Catch ex As Exception
            RaiseEvent ServerError("WriteTextToFile", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a drive space threshold into a ServerError message that includes the drive and the MB
    ''' left. Any threshold value other than the three listed is ignored.
    ''' </summary>
    Public Sub ServercheckspaceEventHandler(ByVal Drive As String, ByVal Threshold As DriveSpaceThreshold, ByVal SpaceLeftinMB As Long)

        Try
            Select Case Threshold

                Case DriveSpaceThreshold.NormalState
                    RaiseEvent ServerError("ServerCheckSpaceEventHandler ", "Normal state " & Drive & " " & SpaceLeftinMB & " Space left")
                Case DriveSpaceThreshold.Warning
                    RaiseEvent ServerError("ServerCheckSpaceEventHandler ", "Warning please free some space on drive " & Drive & " " & SpaceLeftinMB & " Space left")
                Case DriveSpaceThreshold.NotEnoughSpace
                    RaiseEvent ServerError("ServerCheckSpaceEventHandler ", "Not enough space on drive " & Drive & " " & SpaceLeftinMB & " Space left")
            End Select
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects the distinct drive roots of five folders from every device's settings. Roots are
    ''' lower-cased before the duplicate check, so D:\Logs and d:\Archive produce a single d:\
    ''' entry. Each settings object is fetched by indexing mHostObject with the late-bound ipaddress
    ''' member of the entry value. Any exception discards the partial list and returns Nothing.
    ''' </summary>
    Public Function getDrivesFromDeviceSettingsCollection() As ArrayList

        Dim myDeviceSettings As DeviceSettings
        Dim currentDevice As DictionaryEntry
        Dim myArray As ArrayList
        Dim rootpath As String = Nothing
        Dim devicename As String = Nothing
        Try

            myArray = New ArrayList
            System.Console.WriteLine("getDrivesFromDeviceSettingsCollection): Called")

            If mdConfig.mHostObject.Count > 0 Then
                For Each currentDevice In mdConfig.mHostObject
                    myDeviceSettings = CType(mdConfig.mHostObject.Item(currentDevice.Value.ipaddress).getdevicesettings, DeviceSettings)
                    'check logfile folder
                    rootpath = LCase(getDriveAsString(myDeviceSettings.LogFileFolder))
                    If Not IsNothing(rootpath) Then
                        If Not myArray.Contains(rootpath) Then myArray.Add(rootpath)
                    Else
                    End If
                    'check Remotelogfile folder
                    rootpath = LCase(getDriveAsString(myDeviceSettings.LogRemoteFileFolder))
                    If Not IsNothing(rootpath) Then
                        If Not myArray.Contains(rootpath) Then myArray.Add(rootpath)
                    Else
                    End If
                    'check Transferfolder
                    rootpath = LCase(getDriveAsString(myDeviceSettings.TransferFolder))
                    If Not IsNothing(rootpath) Then
                        If Not myArray.Contains(rootpath) Then myArray.Add(rootpath)
                    Else
                    End If
                    'check Archivefolder
                    rootpath = LCase(getDriveAsString(myDeviceSettings.Archivefolder))
                    If Not IsNothing(rootpath) Then
                        If Not myArray.Contains(rootpath) Then myArray.Add(rootpath)
                    Else
                    End If
                    'check errorlogfolder
                    rootpath = LCase(getDriveAsString(myDeviceSettings.ErrorFileFolder))
                    If Not IsNothing(rootpath) Then
                        If Not myArray.Contains(rootpath) Then myArray.Add(rootpath)
                    Else
                    End If
                Next
            Else
            End If
            Return myArray
        Catch ex As Exception
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Returns the root of the path, for example C:\ for C:\Logs\dev1, or \\server\share for a UNC
    ''' path. Errors return Nothing.
    ''' </summary>
    Public Function getDriveAsString(ByVal Folder As String) As String
        Try
            Return Path.GetPathRoot(Folder)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps codes to labels in one numbering. Codes 0 to 7 use the standard syslog severity names
    ''' from Emergency to Debug. Codes 8 to 12 follow with the names of the event log entry types.
    ''' Any other value returns Nothing.
    ''' </summary>
    Public Function getSeverityTypes(ByVal Severity As Integer) As String
        Try
            Select Case Severity
                Case 0
                    Return "Emergency"
                Case 1
                    Return "Alert"
                Case 2
                    Return "Critical"
                Case 3
                    Return "Error"
                Case 4
                    Return "Warning"
                Case 5
                    Return "Notice"
                Case 6
                    Return "Informational"
                Case 7
                    Return "Debug"
                Case 8
                    Return "Error"
                Case 9
                    Return "Warning"
                Case 10
                    Return "Information"
                Case 11
                    Return "Success Audit"
                Case 12
                    Return "Failure Audit"
            End Select

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Folds codes 8 to 12 back into the 0 to 7 range read by getSeverityTypes. Error 8 becomes 3,
    ''' Warning 9 becomes 4, Information 10 and Success Audit 11 become 6 (Informational), and
    ''' Failure Audit 12 becomes 3. Any other input, including a code already in 0 to 7, returns 0.
    ''' </summary>
    Public Function getWindowsEventlogToAlertSeverity(ByVal Severity As Integer) As Integer
        Try
            Select Case Severity

                Case 8
                    Return 3
                Case 9
                    Return 4
                Case 10
                    Return 6
                Case 11
                    Return 6
                Case 12
                    Return 3
            End Select

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Writes each table as semicolon-separated text. It writes a header line of column names, then
    ''' one line per row, with ";" after every field including the last, and two empty lines after
    ''' each table. Any existing file is deleted first. A value CStr cannot convert, such as DBNull,
    ''' throws; the empty catch swallows it and the file ends at that row. The Finally closes the
    ''' writer on every path.
    ''' </summary>
    Public Sub DatasetToCSV(ByVal Apppath As String, ByVal ReportDataset As DataSet)
        Dim writefile As StreamWriter = Nothing
        Try
            If (File.Exists(Apppath)) Then File.Delete(Apppath)
            writefile = New StreamWriter(Apppath)
            For Each mytable As DataTable In ReportDataset.Tables   'Iterate through the tables in the dataset
                For Each mycolumn As DataColumn In mytable.Columns 'Iterate through the columnnames
                    writefile.Write(mycolumn.ColumnName & ";")
                Next
                writefile.WriteLine("")
                For Each myrow As DataRow In mytable.Rows
                    For Each mycolumn As DataColumn In mytable.Columns
                        writefile.Write(CStr(myrow(mycolumn.ColumnName())) & ";")
                    Next
                    writefile.WriteLine("")
                Next
                writefile.WriteLine("")
                writefile.WriteLine("")
            Next
            writefile.Close()
        Catch ex As Exception

        Finally
            If Not IsNothing(writefile) Then writefile.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Saves the dataset as Filename.xml and writes Filename.html under reportpath\currentpath,
    ''' replacing existing files. The HTML is tabledata with each &lt;%CHARTPICTURE%&gt; marker
    ''' replaced by Filename.png. That is a relative name, so a browser looks for the image in the
    ''' same folder as the HTML. Errors end the sub without a report.
    ''' </summary>
    Public Sub WriteDataSetToFile(ByVal Filename As String, ByVal ReportDataset As DataSet, ByVal reportpath As String, ByVal currentpath As String, ByVal tabledata As String)
        Try
            If (File.Exists(reportpath & "\" & currentpath & "\" & Filename & ".xml")) Then File.Delete(reportpath & "\" & currentpath & "\" & Filename & ".xml")
            ReportDataset.WriteXml(reportpath & "\" & currentpath & "\" & Filename & ".xml")
            Dim itemtx As String = ""
            itemtx = Replace(itemtx, "<%TABLEDATA%>", tabledata)

            itemtx = tabledata
            itemtx = Replace(itemtx, "<%CHARTPICTURE%>", Filename & ".png")

            If (File.Exists(reportpath & "\" & currentpath & "\" & Filename & ".html")) Then File.Delete(reportpath & "\" & currentpath & "\" & Filename & ".html")
            Dim writefile As New StreamWriter(reportpath & "\" & currentpath & "\" & Filename & ".html")
            writefile.Write(itemtx)
            writefile.Close()


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the opening of an HTML report: the html and head tags with the title, then a body
    ''' tag with a white background. CreateReportFooter supplies the matching closing tags.
    ''' </summary>
    Public Function CreateReportHeader(ByVal recentreportdata As PelbeVel.ReportData) As String
        Try
            Dim bodycolor As String = "'#FFFFFF'"
            Dim Titlebgcolor As String = "'#FF0000'"
            Dim titletextcolor As String = "'#000000'"
            Dim titlebgcolor_e0 As String = "'#e0e0e0'"
            Dim titletextcolor_e0 As String = "'#000000'"
            Dim titlebgcolor_a0 As String = "'#a0a0a0'"
            Dim titletextcolor_a0 As String = "'#000000'"
            Dim titlebgcolor_c0 As String = "'#c0c0c0'"
            Dim titletextcolor_c0 As String = "'#000000'"
            Dim selectedbgcolor As String = "'#000000'"
            Dim selectedtextcolor As String = "'#A0A0A0'"

            Dim message As String

            Dim sb As New StringBuilder
            sb.AppendLine("<html>")
            sb.AppendLine("<head>")
            sb.AppendLine("<title>EvteLin Security Reporter</title>")
            sb.AppendLine("</head>")
            sb.AppendLine("<body bgcolor=" & bodycolor & ">")

            message = sb.ToString()
            Return message
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a closing center tag followed by the closing body and html tags.
    ''' </summary>
    Public Function CreateReportFooter() As String
        Try

            Dim bodycolor As String = "'#FFFFFF'"

            Dim Titlebgcolor As String = "'#000000'"
            Dim titletextcolor As String = "'#000000'"
            Dim titlebgcolor_e0 As String = "'#e0e0e0'"
            Dim titletextcolor_e0 As String = "'#000000'"
            Dim titlebgcolor_a0 As String = "'#a0a0a0'"
            Dim titletextcolor_a0 As String = "'#000000'"
            Dim titlebgcolor_c0 As String = "'#c0c0c0'"
            Dim titletextcolor_c0 As String = "'#000000'"
            Dim selectedbgcolor As String = "'#000000'"
            Dim selectedtextcolor As String = "'#A0A0A0'"

            Dim message As String
            Dim sb As New StringBuilder
            sb.AppendLine("</center>")
            sb.AppendLine("</body>")
            sb.AppendLine("</html>")
            message = sb.ToString()
            Return message
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Turns two readings of a byte counter taken Time seconds apart into bits per second: the
    ''' delta times 8, divided by Time. Version 1 treats a lower new reading as a 32-bit wrap and
    ''' version 2 as a 64-bit wrap. Any other version, and equal readings, return 0. For example,
    ''' 1000 then 2000 bytes over 10 seconds gives 1000*8/10 = 800. The division yields a Double
    ''' that is rounded when stored in the Long. If Time is 0, that conversion overflows and the
    ''' empty catch makes the result 0.
    ''' </summary>
    Public Function CalcCounterBps(ByVal OldVal As Long, ByVal NewVal As Long, ByVal Time As Integer, Optional ByVal version As Integer = 1) As Long
        Try
            Dim mydiff As Long = 0
            Dim Value As Long = 0
            'A 32 bit Adsl2+ counter can count upto 4228250625 bytes.
            'A 32 bit Adsl16+ counter can count upto 34359738368 bytes. +
            'A 32 bit Gigabit port counter can count upto 34359738368 bytes. +
            'A 64 bit port counter can count upto 1.844674407370955
            ' [Note = 17293822569102704640 - 15581147495711990272]
            ' difference between 2 counter values of can measure upto 1721098735291377872 bytes and hence the error.
            'if MIB Counters are stored in Integer format in Telco Grade Apps and Network Ops Grade Apps
            'A ADSL Port can transfer 34359738368 bytes 274877906944 bits max.
            ' Calculate delta
            ' counter is a 32 bit counter so the maximum value will be 4294967295

            If version = 1 Then

                If NewVal > OldVal Then
                    mydiff = NewVal - OldVal
                    Value = mydiff * 8
                    Value = Value / Time
                    OldVal = NewVal
                ElseIf NewVal < OldVal Then
                    'counter has passed max value of 4294967295
                    mydiff = (NewVal + (4294967296 - OldVal))
                    Value = mydiff * 8
                    Value = Value / Time
                    OldVal = NewVal
                End If

            ElseIf version = 2 Then
                If NewVal > OldVal Then
                    mydiff = NewVal - OldVal
                    Value = mydiff * 8
                    Value = Value / Time
                    OldVal = NewVal
                ElseIf NewVal < OldVal Then
                    ' The sum is built in Decimal because 2^64 does not fit in a Long. CLng
                    ' converts it back, and a result above the Long maximum throws, which the
                    ' catch turns into 0.
                    mydiff = CLng(CDec(NewVal) + (18446744073709551616D - CDec(OldVal)))
                    Value = mydiff * 8
                    Value = Value / Time
                    OldVal = NewVal
                End If

            End If
            Return Value
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' An increase returns the difference. A drop is treated as a restart from zero, so the new
    ''' reading itself is the delta: 50 then 7 gives 7. Equal readings return 0.
    ''' </summary>
    Public Function CalcDeltaNumeric(ByVal OldVal As Double, ByVal NewVal As Double) As Double

        ' Calculate delta

        Try
            If NewVal > OldVal Then
                CalcDeltaNumeric = NewVal - OldVal
            ElseIf OldVal > NewVal Then
                CalcDeltaNumeric = NewVal
            End If
        Catch ex As Exception
            CalcDeltaNumeric = 0
        End Try

    End Function


    ''' <summary>
    ''' Picks the wrap size from the type name: Counter32, Integer32 and Int32 wrap at 2^32, and
    ''' Counter64 wraps at 2^64. The names are compared case-sensitively, so any other spelling or
    ''' type returns 0, as do equal readings. For example, a 32-bit reading of 4294967290 followed
    ''' by 5 gives 5 + (4294967296 - 4294967290) = 11.
    ''' </summary>
    Public Function CalcDelta(ByVal OldVal As Long, ByVal NewVal As Long, ByVal CounterType As String) As Long

        ' Description: Calculate the delta of the passed values
        'A 32 bit Adsl2+ counter can count upto 4,294,967,295 bytes.
        'A 32 bit Adsl16+ counter can count upto 4,294,967,295 bytes. +
        'A 32 bit Gigabit port counter can count upto 34359738368 bytes. +
        Try

            If CounterType = "Counter32" Or CounterType = "Integer32" Or CounterType = "Int32" Then

                ' Calculate delta
                ' counter is a 32 bit counter so the maximum value will be 4294967295

                If NewVal > OldVal Then
                    CalcDelta = NewVal - OldVal
                ElseIf OldVal > NewVal Then
                    ' 2^32 is a Double here, so the sum is computed in floating point and
                    ' converted back to Long on return. Values of this size are exact in a Double.
                    CalcDelta = NewVal + ((2 ^ 32) - OldVal)
                End If

            ElseIf CounterType = "Counter64" Then

                ' Calculate delta
                ' counter is a 64 bit counter so the maximum value will be 18446744073709551615

                If NewVal > OldVal Then
                    CalcDelta = NewVal - OldVal
                ElseIf OldVal > NewVal Then
                    ' This uses the same Decimal sum as CalcCounterBps. A result beyond the Long
                    ' range throws, and the catch returns 0.
                    CalcDelta = CLng(CDec(NewVal) + (18446744073709551616D - CDec(OldVal)))
                End If

            End If
        Catch ex As Exception
            CalcDelta = 0
        End Try
    End Function



    ''' <summary>
    ''' Equal readings return 0. A lower NewVal is counted as a wrap past 4294967295. Example:
    ''' OldVal 4294967290 and NewVal 5 give 11.
    ''' </summary>
    Public Function CalcCounter32Bit(ByVal OldVal As Long, ByVal NewVal As Long, ByVal Time As Integer) As Long
        Try

            Dim mydiff As Long = 0

            'counters maxvalue is 4,294,967,295
            If NewVal > OldVal Then
                mydiff = NewVal - OldVal

            ElseIf NewVal < OldVal Then
                mydiff = (NewVal + (4294967296 - OldVal))

            End If
            CalcCounter32Bit = mydiff
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Returns the settings of every device whose DeviceGroup equals the argument, in the
    ''' enumeration order of mdConfig.mHostObject. An empty host table gives an empty list, and an
    ''' exception gives Nothing.
    ''' </summary>
    Public Function getDeviceSettingsByDeviceGroup(ByVal DeviceGroup As Integer) As List(Of PelbeVel.DeviceSettings)

        Dim myDeviceSettings As DeviceSettings
        Dim currentDevice As DictionaryEntry
        Dim myDeviceList As New List(Of PelbeVel.DeviceSettings)
        Try

            System.Console.WriteLine("CustomerManager.getDeviceSettingsByDeviceGroup): Called")

            If mdConfig.mHostObject.Count > 0 Then
                For Each currentDevice In mdConfig.mHostObject
                    myDeviceSettings = CType(mdConfig.mHostObject.Item(currentDevice.Value.ipaddress).getdevicesettings, DeviceSettings)
                    If myDeviceSettings.DeviceGroup = DeviceGroup Then

                        myDeviceList.Add(myDeviceSettings)
                    End If
                Next
            Else
            End If
            Return myDeviceList
        Catch ex As Exception
            getDeviceSettingsByDeviceGroup = Nothing
        Finally
            ' Clearing the local variable here does not affect the caller, because the Return
            ' above has already captured the list reference.
            myDeviceList = Nothing
        End Try
    End Function

    Public Function getDeviceSettings(ByVal Device As String) As DeviceSettings

        Try
            ' A keyed lookup in mdConfig.mHostObject. The other routines here index the table with
            ' each entry value's ipaddress. Any failure returns Nothing.
            Return CType(mdConfig.mHostObject.Item(Device).GetDeviceSettings, DeviceSettings)

        Catch ex As Exception
            getDeviceSettings = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Scans linearly for the first device whose settings have the matching DeviceID. No match lets
    ''' the loop finish and return Nothing, and an exception does the same.
    ''' </summary>
    Public Function getDeviceSettingsByDeviceID(ByVal DeviceID As String) As DeviceSettings

        Dim currentDevice As DictionaryEntry
        Try

            If Not IsNothing(mdConfig.mHostObject) Then
                For Each currentDevice In mdConfig.mHostObject
                    Dim mydevicesettings = CType(mdConfig.mHostObject.Item(currentDevice.Value.ipaddress).getdevicesettings, DeviceSettings)
                    If mydevicesettings.DeviceID = DeviceID Then

                        Return mydevicesettings
                    End If
                Next

            Else

            End If


        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Scans linearly and returns the host entry with the matching device ID. As soon as an entry
    ''' with an empty ID is reached, the search stops and returns Nothing, so matches after it are
    ''' not found. An exception, such as one from an entry with no ID, ends the function with the
    ''' default Nothing.
    ''' </summary>
    Public Function getDeviceByDeviceID(ByVal DeviceID As String) As SyslogHost

        Dim currentDevice As DictionaryEntry
        Try

            If Not IsNothing(mdConfig.mHostObject) Then
                For Each currentDevice In mdConfig.mHostObject
                    Dim myDevice = mdConfig.mHostObject.Item(currentDevice.Value.ipaddress).deviceid.ToString
                    If Not String.IsNullOrEmpty(myDevice) Then
                        If DeviceID = myDevice Then
                            Return CType(currentDevice.Value, SyslogHost)
                        End If
                    Else
                        Return Nothing
                    End If

                Next

            Else
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            'group will have no id 
        End Try

    End Function

    ''' <summary>
    ''' Runs the same scan on the IP address text, and also stops at the first entry with an empty
    ''' address.
    ''' </summary>
    Public Function getDeviceByDeviceIPAddress(ByVal IpAddress As String) As SyslogHost

        Dim currentDevice As DictionaryEntry
        Try

            If Not IsNothing(mdConfig.mHostObject) Then
                For Each currentDevice In mdConfig.mHostObject
                    Dim myDevice = mdConfig.mHostObject.Item(currentDevice.Value.ipaddress).IPAddress.ToString
                    If Not String.IsNullOrEmpty(myDevice) Then
                        If IpAddress = myDevice Then
                            Return CType(currentDevice.Value, SyslogHost)
                        End If
                    Else
                        Return Nothing
                    End If

                Next

            Else
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            'group will have no id 
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Matches host names without regard to case by lower-casing both sides, so FW01 finds fw01. An
    ''' empty host name ends the search, as in the ID and address scans.
    ''' </summary>
    Public Function getDeviceByDeviceName(ByVal DeviceName As String) As SyslogHost

        Dim currentDevice As DictionaryEntry
        Try

            If Not IsNothing(mdConfig.mHostObject) Then
                For Each currentDevice In mdConfig.mHostObject
                    Dim myDevice = mdConfig.mHostObject.Item(currentDevice.Value.ipaddress).Hostname.ToString
                    If Not String.IsNullOrEmpty(myDevice) Then
                        If DeviceName.ToLower = myDevice.ToLower Then
                            Return CType(currentDevice.Value, SyslogHost)
                        End If
                    Else
                        Return Nothing
                    End If

                Next

            Else
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            'group will have no id 
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Serializes the discovered device list to XML and replaces the file. FileShare.ReadWrite lets
    ''' other handles stay open on the file while it is written. Errors end the sub without a
    ''' report.
    ''' </summary>
    Public Sub SaveDiscoveredDeviceList(ByVal Apppath As String, ByVal DeviceList As List(Of PelbeVel.DiscoveredDevice))
        Try
            Dim writeXML As XmlSerializer = New XmlSerializer(GetType(List(Of PelbeVel.DiscoveredDevice)))
            Using writer As New System.IO.FileStream(Apppath, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite)
                writeXML.Serialize(writer, DeviceList)
            End Using
            writeXML = Nothing
        Catch ex As Exception

        End Try
    End Sub
End Module
