' Collects Linux host statistics over SNMP through a network agent: processor load, memory and
' swap sizes, per-volume storage triples and the running process list. Most scalar readers make
' one NetworkAgent_SNMPGet with a fixed OID and timeout 3000, and they turn every failure into 0,
' so a zero reading looks the same as a failed one. The storage readers send three OIDs in one
' NetworkAgent_SNMPgetArray call and report success or failure in an SNMP_Data.
' NetworkAgent_getProcessInfoUbuntu builds on NetworkAgent_getProcessList, walking the whole
' process table and picking one entry by name.
Imports System.Net
Imports PelbeVel
Imports System.Threading
Module NetworkAgent_Linux

    ''' <summary>
    ''' CInt rounds the value, so "0.35" gives 0 and "1.50" gives 2. A non-numeric value, a failed
    ''' status, a missing reply, an unknown agent or an exception all end with the Integer default
    ''' of 0.
    ''' </summary>
    Public Function NetworkAgent_getSNMPLinux_CPU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Integer
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.10.1.3.2", Cred, 3000)
                If IsNothing(SNMPReply) = False Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then Return CInt(SNMPReply.Value) Else Return 0
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Averages the per-processor values from a subtree walk. Rows 10, 25 and 40 give 75 / 3 = 25.
    ''' Rows 10 and 15 give 12.5, which CInt rounds to the even 12.
    ''' </summary>
    Public Function NetworkAgent_getSNMPLinux_CPU_Table(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Integer
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentExist(NetworkAgentID) Then
                Dim table = NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.2.1.25.3.3.1.2", Cred, 3000, SNMPWalkMethod.WithinSubtree)
                If IsNothing(table) = False Then
                    Dim tablesize = table.Count
                    Dim totalvalue As Integer
                    For Each cpu As SNMP_Walk_Data In table
                        ' Each Value is converted to Integer as it is added. A non-numeric value
                        ' throws, and the Catch then returns 0.
                        totalvalue += cpu.Value
                    Next

                    ' An empty table makes this 0 / 0, and converting that result throws, so an
                    ' empty walk also ends in the Catch with 0.
                    If IsNumeric(totalvalue) Then Return CInt(totalvalue / tablesize) Else Return 0

                End If
            End If
            ' Reached when the agent ID is unknown or the walk returned Nothing.
            Return 0
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' The reported figure is multiplied by 1024 into a Long, so 2048 becomes 2,097,152. Every
    ''' failure path gives 0.
    ''' </summary>
    Public Function NetworkAgent_getSNMPLinux_TotalMem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0

            If NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.4.5.0", Cred, 3000)

                If IsNothing(SNMPReply) = False Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then Return SNMPReply.Value * 1024 Else Return 0
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Same scaling as the total-memory reader, applied to the free-memory OID.
    ''' </summary>
    Public Function NetworkAgent_getSNMPLinux_FreeMem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.4.6.0", Cred, 3000)

                If IsNothing(SNMPReply) = False Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then Return SNMPReply.Value * 1024 Else Return 0
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Same scaling, for total swap.
    ''' </summary>
    Public Function NetworkAgent_getSNMPLinux_TotalSwap(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.4.3.0", Cred, 3000)

                If IsNothing(SNMPReply) = False Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then Return SNMPReply.Value * 1024 Else Return 0
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Same scaling, for free swap.
    ''' </summary>
    Public Function NetworkAgent_getSNMPLinux_FreeSwap(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.4.4.0", Cred, 3000)

                If IsNothing(SNMPReply) = False Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then Return SNMPReply.Value * 1024 Else Return 0
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Requests three values of one storage entry in a single call, with StorageIndex appended to
    ''' each OID, so index 31 asks for ...9.1.6.31, ...9.1.8.31 and ...9.1.7.31. No agent check is
    ''' made here, and the timeout is fixed at 10000.
    ''' </summary>
    Public Function NetworkAgent_getHostRessourcesStorageUsedUbuntu(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential, ByVal StorageIndex As Integer) As SNMP_Data
        Dim data As New SNMP_Data
        Try
            Dim datacoll As New List(Of SNMP_Data_Value)
            Dim snmpObj1 As New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.6." & StorageIndex, SNMP_DataType.Integer, Nothing)
            datacoll.Add(snmpObj1)
            snmpObj1 = New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.8." & StorageIndex, SNMP_DataType.Integer, Nothing)
            datacoll.Add(snmpObj1)
            snmpObj1 = New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.7." & StorageIndex, SNMP_DataType.Integer, Nothing)
            datacoll.Add(snmpObj1)
            Dim response As List(Of SNMP_Walk_Data) = NetworkAgent_SNMPgetArray(NetworkAgentID, ipaddress, datacoll, Cred, 10000)
            If IsNothing(response) = False Then
                Dim lstvalue As New ArrayList
                For Each item As SNMP_Walk_Data In response
                    Select Case True
                        ' The trailing dot keeps an OID under a column such as ...9.1.60 from
                        ' matching the ...9.1.6 prefix.
                        Case item.OID.StartsWith("1.3.6.1.4.1.2021.9.1.6.")
                            ' Values are kept as strings in response order, not request order. A
                            ' Nothing value is dropped, so later values shift forward and the list
                            ' can hold fewer than three entries.
                            If item.Value IsNot Nothing Then lstvalue.Add(item.Value.ToString)
                        Case item.OID.StartsWith("1.3.6.1.4.1.2021.9.1.8.")
                            If item.Value IsNot Nothing Then lstvalue.Add(item.Value.ToString)
                        Case item.OID.StartsWith("1.3.6.1.4.1.2021.9.1.7.")
                            If item.Value IsNot Nothing Then lstvalue.Add(item.Value.ToString)
                    End Select
                Next
                ' An empty but non-Nothing response also lands here and reports Status True with
                ' an empty list.
                data.OID = StorageIndex
                data.Value = lstvalue
                data.StatusText = "OK"
                data.Status = True
                Return data
            Else
                ' Only a Nothing response counts as "No data". The index is still stored in OID so
                ' the caller can tell which entry failed.
                data.OID = StorageIndex
                data.StatusText = "No data"
                data.Status = False
                Return data
            End If
        Catch ex As Exception
            data.OID = StorageIndex
            data.StatusText = "Error in NetworkAgent_getHostRessourcesStorageUsedUbuntu " & ex.Message
            data.Status = False
            Return data
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the Ubuntu storage reader, but it reads the host-resources storage columns
    ''' ...25.2.3.1.4, .5 and .6 for StorageIndex.
    ''' </summary>
    Public Function NetworkAgent_getHostRessourcesStorageUsed(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential, ByVal StorageIndex As Integer) As SNMP_Data
        Dim data As New SNMP_Data
        Try
            Dim datacoll As New List(Of SNMP_Data_Value)
            Dim snmpObj1 As New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.4." & StorageIndex, SNMP_DataType.Integer, Nothing)
            datacoll.Add(snmpObj1)
            snmpObj1 = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.5." & StorageIndex, SNMP_DataType.Integer, Nothing)
            datacoll.Add(snmpObj1)
            snmpObj1 = New SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.6." & StorageIndex, SNMP_DataType.Integer, Nothing)
            datacoll.Add(snmpObj1)
            Dim response As List(Of SNMP_Walk_Data) = NetworkAgent_SNMPgetArray(NetworkAgentID, ipaddress, datacoll, Cred, 10000)
            If IsNothing(response) = False Then
                Dim lstvalue As New ArrayList
                For Each item As SNMP_Walk_Data In response
                    Select Case True
                        Case item.OID.StartsWith("1.3.6.1.2.1.25.2.3.1.4.")
                            If item.Value IsNot Nothing Then lstvalue.Add(item.Value.ToString)
                        Case item.OID.StartsWith("1.3.6.1.2.1.25.2.3.1.5.")
                            If item.Value IsNot Nothing Then lstvalue.Add(item.Value.ToString)
                        Case item.OID.StartsWith("1.3.6.1.2.1.25.2.3.1.6.")
                            If item.Value IsNot Nothing Then lstvalue.Add(item.Value.ToString)
                    End Select

                Next
                data.OID = StorageIndex
                data.Value = lstvalue
                data.StatusText = "OK"
                data.Status = True
                Return data
            Else
                data.OID = StorageIndex
                data.StatusText = "No data"
                data.Status = False
                Return data
            End If
        Catch ex As Exception
            data.OID = StorageIndex
            data.StatusText = "Error in NetworkAgent_getHostRessourcesStorageUsed " & ex.Message
            data.Status = False
            Return data
        End Try
    End Function

    Public Function NetworkAgent_getProcessList(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential) As List(Of ProcessInfo)
        Dim lst As New List(Of ProcessInfo)
        Dim ldata As List(Of SNMP_Walk_Data)
        Try
            ' The nested single-line If returns an empty list only for a non-empty, unknown agent
            ' ID. An empty ID skips the check, and the walk is still attempted.
            If String.IsNullOrEmpty(NetworkAgentID) = False Then If NetworkAgentExist(NetworkAgentID) = False Then Return lst
            ldata = NetworkAgent_SNMPWalk(NetworkAgentID, ipaddress, "1.3.6.1.2.1.25.4.2.1.2", Cred, Cred.Timeout, SNMPWalkMethod.WithinSubtree)
            If IsNothing(ldata) = False Then
                For Each item As SNMP_Walk_Data In ldata
                    Dim nfo As New ProcessInfo
                    ' The text after the last dot becomes the process ID, so an OID ending in
                    ' .1234 gives 1234. An empty or non-numeric tail gives 0.
                    Dim temppid As String = item.OID.Substring(item.OID.LastIndexOf(".") + 1)
                    If String.IsNullOrEmpty(temppid) = False Then
                        If IsNumeric(temppid) Then
                            nfo.ProcessID = CInt(temppid)
                        Else
                            nfo.ProcessID = 0
                        End If
                    Else
                        nfo.ProcessID = 0
                    End If
                    ' A row with no value is skipped and does not enter the list.
                    If item.Value Is Nothing Then Continue For
                    nfo.ProcessName = item.Value.ToString
                    lst.Add(nfo)
                Next
            End If
            ' The return value is captured before Finally runs, so clearing lst there does not
            ' empty the caller's list.
            Return lst
        Catch ex As Exception
            ' An exception yields Nothing rather than a partial list, so callers must handle both
            ' Nothing and an empty list.
            Return Nothing
        Finally
            ldata = Nothing
            lst = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first process whose name equals ProcessName, and later duplicates are ignored.
    ''' It returns Nothing when nothing matches, the list is Nothing or a call throws. Each call
    ''' repeats the full process walk.
    ''' </summary>
    Public Function NetworkAgent_getProcessInfoUbuntu(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential, ByVal ProcessName As String) As ProcessInfo
        Dim list As List(Of ProcessInfo)
        Try
            list = NetworkAgent_getProcessList(NetworkAgentID, ipaddress, Cred)
            If IsNothing(list) = False Then
                For Each item As ProcessInfo In list
                    If item.ProcessName = ProcessName Then Return item
                Next
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            list = Nothing
        End Try
    End Function
End Module
