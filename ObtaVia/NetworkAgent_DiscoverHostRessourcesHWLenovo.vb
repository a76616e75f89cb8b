' Discovers hardware components on a baseboard management controller over SNMP and turns them into
' monitor configurations, with one region each for voltage, temperature, power supply, memory,
' disk, fan and processor. Every region chains three functions: an entry function checks the
' network agent, an SNMP_HW_Discover function walks one table subtree with SNMPv1, and a WalkTo
' parser rebuilds one asset object per table row from the flat walk rows. The parser creates items
' from the index column and then fills their fields by matching the last OID component, so it
' depends on index rows arriving before attribute rows. The entry function maps each asset to an
' active SNMP monitor whose OID field holds the row index and whose description holds the name.
' Failures come back as Nothing, while a non-empty agent ID that is not found yields an empty
' list.
Imports System.Net
Imports PelbeVel
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports NSSnmpInfo
Imports RedFishApiStandard


''' <summary>
''' The functions keep no shared state between calls; each call builds its own lists from scratch.
''' </summary>
Module NetworkAgent_DiscoverHostRessourcesHWLenovo
#Region "Lenovo BMC HW Voltage Discover"

    ''' <summary>
    ''' Returns one SNMPMonitorConfiguration per voltage sensor row in an ArrayList. The result is
    ''' an empty list for an unknown non-empty agent ID, and Nothing when the walk or the parse
    ''' fails.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_Voltage(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim Res As ArrayList
        Dim NewMon As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim HW As List(Of Asset_HW_Voltage)
        Try
            Res = New ArrayList
            ' A null or empty agent ID skips the existence check and goes straight to the walk.
            ' Only a non-empty ID that NetworkAgentExist rejects stops here, and it returns the
            ' still-empty list rather than Nothing.
            If (Not String.IsNullOrEmpty(NetworkAgentID)) Then
                If (NetworkAgentExist(NetworkAgentID) = False) Then
                    Return Res
                End If
            End If

            ' HW is Nothing when the walk returned Nothing or when an exception ended the discover
            ' or parse step. An empty list means the walk worked but held no index-column rows.
            HW = SNMP_HW_Discover_Lenovo_BMC_Voltage(NetworkAgentID, IPAddress, Cred)
            If (IsNothing(HW) = False) Then
                For Each _hw As Asset_HW_Voltage In HW
                    NewMon = New SNMPMonitorConfiguration
                    NewMon.MonAgentType = MonitorAgentType.SNMP
                    NewMon.MonType = MonitorType.Lenovo_BMC_HW_Voltage
                    ' Only the row index from the index column is stored, such as 3, not a dotted
                    ' OID. The sensor name becomes the description.
                    NewMon.OID = _hw.Index
                    NewMon.Description = _hw.Name
                    NewMon.Active = True
                    Res.Add(NewMon)
                Next

                ' An empty HW list also reaches here and yields an empty ArrayList, which is the
                ' same result as the unknown-agent case above.
                Return Res
            Else
                Return Nothing
            End If


        Catch ex As Exception
            ' Any exception, whether from NetworkAgentExist or from building the monitors, turns
            ' into Nothing.
            Return Nothing
        Finally
            ' The Finally block only clears local references. The Return value has already been
            ' taken by then, so the list the caller receives stays intact.
            Res = Nothing
            NewMon = Nothing
            SNMPValues = Nothing
            HW = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the voltage table and hands the rows to the parser. When the walk returns Nothing or
    ''' throws, no Return runs inside the Try, so the function ends with the default value Nothing.
    ''' </summary>
    Public Function SNMP_HW_Discover_Lenovo_BMC_Voltage(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_Voltage)
        Dim SNMPWalk As List(Of SNMP_Walk_Data)
        Try
            ' A zero timeout counts as unset and becomes 10000 before it is passed to the walk.
            ' Any other value, including a negative one, is used unchanged.
            If (Cred.Timeout = 0) Then
                Cred.Timeout = 10000
            End If
            ' The walk starts two levels above the table entry that the parser matches as root
            ' plus ".2.1.<column>.". Rows from other branches of this subtree match no case and
            ' are dropped during parsing.
            SNMPWalk = NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.2", Cred, Cred.Timeout, SNMPWalkMethod.SNMPv1)
            If IsNothing(SNMPWalk) = False Then
                ' we walked successfully now lets convert the walk to voltage sensors
                Return WalkTo_HW_Lenovo_BMC_Voltage(SNMPWalk)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SNMPWalk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Column 1 rows create a sensor whose Index is the row's value. Columns 2, 3 and 11 set Name,
    ''' Value and StatusString on the sensor whose Index equals the last OID component. Null input
    ''' gives an empty list, and an exception leaves through the empty Catch, so the function
    ''' returns Nothing.
    ''' </summary>
    Public Function WalkTo_HW_Lenovo_BMC_Voltage(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_Voltage)
        Dim Res As New List(Of Asset_HW_Voltage)
        Try
            If (IsNothing(WalkData) = False) Then
                For Each line In WalkData
                    ' Removing a leading dot makes the OID start with "1.3" so the prefixes below
                    ' can match. For example, ".1.3.6.1.4.1.19046.11.1.1.2.2.1.2.3" becomes
                    ' "1.3.6.1.4.1.19046.11.1.1.2.2.1.2.3".
                    If (line.OID.StartsWith(".") = True) Then
                        line.OID = Strings.Right(line.OID, line.OID.Length - 1)
                    End If

                    Dim SplitValue() As String
                    ' The last element of the split is the row key used for lookups. For example,
                    ' "…2.2.1.2.3" yields "3". A row index made of several components would only
                    ' contribute its last part.
                    SplitValue = Split(line.OID, ".")

                    Dim ind As Long

                    ' Select Case True runs the first Case whose test is True. Each prefix ends in
                    ' a dot, so the column 1 case does not also catch column 11: "…2.2.1.11.4"
                    ' does not start with "…2.2.1.1." because the character after that "1" is "1",
                    ' not ".". Rows of columns with no case, such as 4 or 5, are skipped.
                    Select Case True
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.2.2.1.1."))
                            'everytime we find a new index we have to add a new hardware item to the collection
                            Dim New_HW As New Asset_HW_Voltage
                            ' The key comes from the index column's value, not from the OID
                            ' suffix. Later lookups succeed only when the device reports the same
                            ' number in both places, such as row "…1.3" carrying the value 3.
                            New_HW.Index = line.Value
                            Res.Add(New_HW)
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.2.2.1.2."))
                            ' Assigning the split string to a Long relies on implicit conversion.
                            ' A non-numeric suffix throws, and the whole parse then returns
                            ' Nothing. With "…2.2.1.2.3", ind becomes 3.
                            ind = SplitValue(SplitValue.Length - 1)
                            ' Find returns Nothing when no sensor has that index, for instance
                            ' when an attribute row precedes its index row. The next assignment
                            ' then throws and the function returns Nothing instead of a partial
                            ' list. An SNMP walk yields rows in lexicographic OID order, so all
                            ' column 1 rows come before column 2, 3 and 11 rows.
                            Dim New_HW As Asset_HW_Voltage = Res.Find(Function(p) p.Index = ind)
                            New_HW.Name = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.2.2.1.3."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Voltage = Res.Find(Function(p) p.Index = ind)
                            ' The raw walk value is assigned without ToString, unlike Name and
                            ' StatusString, so its conversion depends on the type of the Value
                            ' property.
                            New_HW.Value = line.Value
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.2.2.1.11."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Voltage = Res.Find(Function(p) p.Index = ind)
                            New_HW.StatusString = line.Value.ToString()
                    End Select
                Next

                ' Both branches return the same list, so null input and a walk with no matching
                ' rows both give an empty list, not Nothing.
                Return Res
            Else
                Return Res
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Lenovo BMC HW Temperature Discover"

    ''' <summary>
    ''' Follows the voltage entry step for step: agent check, walk, then one monitor per temperature
    ''' sensor typed Lenovo_BMC_HW_Temp. It returns an empty list for an unknown non-empty agent and
    ''' Nothing on failure.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_Temp(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim Res As ArrayList
        Dim NewMon As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim HW As List(Of Asset_HW_Temp)
        Try
            Res = New ArrayList
            If (Not String.IsNullOrEmpty(NetworkAgentID)) Then
                If (NetworkAgentExist(NetworkAgentID) = False) Then
                    Return Res
                End If
            End If

            HW = SNMP_HW_Discover_Lenovo_BMC_Temp(NetworkAgentID, IPAddress, Cred)
            If (IsNothing(HW) = False) Then
                For Each _hw As Asset_HW_Temp In HW
                    NewMon = New SNMPMonitorConfiguration
                    NewMon.MonAgentType = MonitorAgentType.SNMP
                    NewMon.MonType = MonitorType.Lenovo_BMC_HW_Temp
                    ' The row index, not a full OID, is stored here, and the sensor name becomes
                    ' the description.
                    NewMon.OID = _hw.Index
                    NewMon.Description = _hw.Name
                    NewMon.Active = True
                    Res.Add(NewMon)
                Next

                Return Res
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Res = Nothing
            NewMon = Nothing
            SNMPValues = Nothing
            HW = Nothing
        End Try
    End Function

    Public Function SNMP_HW_Discover_Lenovo_BMC_Temp(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_Temp)
        Dim SNMPWalk As List(Of SNMP_Walk_Data)
        Try
            ' As in every discover function in this module, a zero timeout becomes 10000.
            If (Cred.Timeout = 0) Then
                Cred.Timeout = 10000
            End If
            ' This root is the table entry itself, so walked rows begin directly with the
            ' "…1.2.1.<column>." prefixes the parser matches.
            SNMPWalk = NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.1.2.1", Cred, Cred.Timeout, SNMPWalkMethod.SNMPv1)
            If IsNothing(SNMPWalk) = False Then
                ' we walked successfully now lets convert the walk to temperature sensors
                Return WalkTo_HW_Lenovo_BMC_Temp(SNMPWalk)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SNMPWalk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Column 1 creates a sensor keyed by its value. Columns 2, 3 and 11 fill Name, Value and
    ''' StatusString by the last OID component. Null input yields an empty list, and an exception
    ''' returns Nothing through the empty Catch.
    ''' </summary>
    Public Function WalkTo_HW_Lenovo_BMC_Temp(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_Temp)
        Dim Res As New List(Of Asset_HW_Temp)
        Try
            If (IsNothing(WalkData) = False) Then
                For Each line In WalkData
                    If (line.OID.StartsWith(".") = True) Then
                        line.OID = Strings.Right(line.OID, line.OID.Length - 1)
                    End If

                    Dim SplitValue() As String
                    SplitValue = Split(line.OID, ".")

                    Dim ind As Long

                    Select Case True
                        ' The trailing dot keeps this case from matching column 11 rows such as
                        ' "…1.2.1.11.2", which fall to the last case.
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.1.2.1.1."))
                            'everytime we find a new index we have to add a new hardware item to the collection
                            Dim New_HW As New Asset_HW_Temp
                            New_HW.Index = line.Value
                            Res.Add(New_HW)
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.1.2.1.2."))
                            ' For "…1.2.1.3.2", the suffix 2 selects the sensor whose index value
                            ' was 2. If no such sensor exists, the assignment throws and the parse
                            ' returns Nothing.
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Temp = Res.Find(Function(p) p.Index = ind)
                            New_HW.Name = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.1.2.1.3."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Temp = Res.Find(Function(p) p.Index = ind)
                            New_HW.Value = line.Value
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.1.2.1.11."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Temp = Res.Find(Function(p) p.Index = ind)
                            New_HW.StatusString = line.Value.ToString()
                    End Select
                Next
                Return Res
            Else
                Return Res
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Lenovo BMC HW Power Supply Discover"

    ''' <summary>
    ''' Power-supply discovery follows the same agent check and result rules as the other entries,
    ''' producing one Lenovo_BMC_HW_PowerSupply monitor per supply row.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_PSU(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim Res As ArrayList
        Dim NewMon As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim HW As List(Of Asset_HW_PowerSupply)
        Try
            Res = New ArrayList
            If (Not String.IsNullOrEmpty(NetworkAgentID)) Then
                If (NetworkAgentExist(NetworkAgentID) = False) Then
                    Return Res
                End If
            End If

            HW = SNMP_HW_Discover_Lenovo_BMC_PSU(NetworkAgentID, IPAddress, Cred)
            If (IsNothing(HW) = False) Then
                For Each _hw As Asset_HW_PowerSupply In HW
                    NewMon = New SNMPMonitorConfiguration
                    NewMon.MonAgentType = MonitorAgentType.SNMP
                    NewMon.MonType = MonitorType.Lenovo_BMC_HW_PowerSupply
                    ' Only the row index is kept as the monitor OID. The part and serial numbers
                    ' gathered by the parser are not copied into the monitor.
                    NewMon.OID = _hw.Index
                    NewMon.Description = _hw.Name
                    NewMon.Active = True
                    Res.Add(NewMon)
                Next

                Return Res
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Res = Nothing
            NewMon = Nothing
            SNMPValues = Nothing
            HW = Nothing
        End Try
    End Function

    Public Function SNMP_HW_Discover_Lenovo_BMC_PSU(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_PowerSupply)
        Dim SNMPWalk As List(Of SNMP_Walk_Data)
        Try
            If (Cred.Timeout = 0) Then
                Cred.Timeout = 10000
            End If
            ' The walk covers the power-supply table entry whose columns the parser reads.
            SNMPWalk = NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.11.2.1", Cred, Cred.Timeout, SNMPWalkMethod.SNMPv1)
            If IsNothing(SNMPWalk) = False Then
                ' we walked successfully now lets convert the walk to power supplies
                Return WalkTo_HW_Lenovo_BMC_PSU(SNMPWalk)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SNMPWalk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Column 1 creates a supply. Columns 2, 3, 5 and 6 fill Name, Partnumber, SerialNumber and
    ''' StatusString. Column 4 and any other column are ignored. Unlike the sensor parsers, no
    ''' numeric reading is stored.
    ''' </summary>
    Public Function WalkTo_HW_Lenovo_BMC_PSU(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_PowerSupply)
        Dim Res As New List(Of Asset_HW_PowerSupply)
        Try
            If (IsNothing(WalkData) = False) Then
                For Each line In WalkData
                    If (line.OID.StartsWith(".") = True) Then
                        line.OID = Strings.Right(line.OID, line.OID.Length - 1)
                    End If

                    Dim SplitValue() As String
                    SplitValue = Split(line.OID, ".")

                    Dim ind As Long

                    Select Case True
                        ' Every index row adds a new supply, so a repeated index value produces
                        ' two entries, and Find later updates only the first of them.
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.1."))
                            'everytime we find a new index we have to add a new hardware item to the collection
                            Dim New_HW As New Asset_HW_PowerSupply
                            New_HW.Index = line.Value
                            Res.Add(New_HW)
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.2."))
                            ' With "…11.2.1.2.1", ind is 1, so the name goes to the supply created
                            ' from index value 1.
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_PowerSupply = Res.Find(Function(p) p.Index = ind)
                            New_HW.Name = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.3."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_PowerSupply = Res.Find(Function(p) p.Index = ind)
                            ' ToString stores the part number as text, whatever type the walk
                            ' value has.
                            New_HW.Partnumber = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.5."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_PowerSupply = Res.Find(Function(p) p.Index = ind)
                            New_HW.SerialNumber = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.6."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_PowerSupply = Res.Find(Function(p) p.Index = ind)
                            ' Column 6 carries the status for supplies, whereas the temperature
                            ' and voltage tables use column 11.
                            New_HW.StatusString = line.Value.ToString()
                    End Select
                Next
                Return Res
            Else
                Return Res
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Lenovo BMC HW Memory Discover"

    ' Memory

    Public Function NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_Mem(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        ' Memory-module discovery uses the same agent check and Nothing-versus-empty rules as the
        ' other entries, producing one Lenovo_BMC_HW_Memory monitor per module row.
        Dim Res As ArrayList
        Dim NewMon As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim HW As List(Of Asset_HW_Memory)
        Try
            Res = New ArrayList
            If (Not String.IsNullOrEmpty(NetworkAgentID)) Then
                If (NetworkAgentExist(NetworkAgentID) = False) Then
                    Return Res
                End If
            End If

            HW = SNMP_HW_Discover_Lenovo_BMC_Memory(NetworkAgentID, IPAddress, Cred)
            If (IsNothing(HW) = False) Then
                For Each _hw As Asset_HW_Memory In HW
                    NewMon = New SNMPMonitorConfiguration
                    NewMon.MonAgentType = MonitorAgentType.SNMP
                    NewMon.MonType = MonitorType.Lenovo_BMC_HW_Memory
                    NewMon.OID = _hw.Index
                    NewMon.Description = _hw.Name
                    NewMon.Active = True
                    Res.Add(NewMon)
                Next

                Return Res
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Res = Nothing
            NewMon = Nothing
            SNMPValues = Nothing
            HW = Nothing
        End Try
    End Function

    Public Function SNMP_HW_Discover_Lenovo_BMC_Memory(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_Memory)
        Dim SNMPWalk As List(Of SNMP_Walk_Data)
        Try
            If (Cred.Timeout = 0) Then
                Cred.Timeout = 10000
            End If
            ' The walk root is the memory table entry, so every returned row starts with one of
            ' the "…5.21.1.<column>." prefixes or is skipped.
            SNMPWalk = NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.5.21.1", Cred, Cred.Timeout, SNMPWalkMethod.SNMPv1)
            If IsNothing(SNMPWalk) = False Then
                ' we walked successfully now lets convert the walk to memory modules
                Return WalkTo_HW_Lenovo_BMC_Memory(SNMPWalk)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SNMPWalk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Column 1 creates a module. Columns 2, 3, 4, 7, 8 and 9 fill Name, Partnumber, SerialNumber,
    ''' Size, StatusString and Speed, each looked up by the last OID component.
    ''' </summary>
    Public Function WalkTo_HW_Lenovo_BMC_Memory(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_Memory)
        Dim Res As New List(Of Asset_HW_Memory)
        Try
            If (IsNothing(WalkData) = False) Then
                For Each line In WalkData
                    If (line.OID.StartsWith(".") = True) Then
                        line.OID = Strings.Right(line.OID, line.OID.Length - 1)
                    End If

                    Dim SplitValue() As String
                    SplitValue = Split(line.OID, ".")

                    Dim ind As Long

                    ' The cases are tested in the order 1, 2, 7, 9, 3, 4, 8. Since every prefix
                    ' ends in a dot, no row can satisfy two cases, so this order does not change
                    ' the result.
                    Select Case True
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.1."))
                            'everytime we find a new index we have to add a new hardware item to the collection
                            Dim New_HW As New Asset_HW_Memory
                            New_HW.Index = line.Value
                            Res.Add(New_HW)
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.2."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Memory = Res.Find(Function(p) p.Index = ind)
                            New_HW.Name = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.7."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Memory = Res.Find(Function(p) p.Index = ind)
                            ' Size and Speed take the raw walk value without ToString, so their
                            ' stored form depends on the property types.
                            New_HW.Size = line.Value
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.9."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Memory = Res.Find(Function(p) p.Index = ind)
                            New_HW.Speed = line.Value
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.3."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Memory = Res.Find(Function(p) p.Index = ind)
                            New_HW.Partnumber = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.4."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Memory = Res.Find(Function(p) p.Index = ind)
                            ' Serial and part numbers are converted to text so their stored form
                            ' does not depend on the walk value's type.
                            New_HW.SerialNumber = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.8."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Memory = Res.Find(Function(p) p.Index = ind)
                            New_HW.StatusString = line.Value.ToString()
                    End Select
                Next
                Return Res
            Else
                Return Res
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Lenovo BMC HW Disk Discover"

    ''' <summary>
    ''' Physical-disk discovery returns one Lenovo_BMC_HW_Disk monitor per disk row, with the same
    ''' empty-list and Nothing outcomes as the other entries.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_Disk(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim Res As ArrayList
        Dim NewMon As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim HW As List(Of Asset_HW_PhysicalDisk)
        Try
            Res = New ArrayList
            If (Not String.IsNullOrEmpty(NetworkAgentID)) Then
                If (NetworkAgentExist(NetworkAgentID) = False) Then
                    Return Res
                End If
            End If

            HW = SNMP_HW_Discover_Lenovo_BMC_Disk(NetworkAgentID, IPAddress, Cred)
            If (IsNothing(HW) = False) Then
                For Each _hw As Asset_HW_PhysicalDisk In HW
                    NewMon = New SNMPMonitorConfiguration
                    NewMon.MonAgentType = MonitorAgentType.SNMP
                    NewMon.MonType = MonitorType.Lenovo_BMC_HW_Disk
                    NewMon.OID = _hw.Index
                    NewMon.Description = _hw.Name
                    NewMon.Active = True
                    Res.Add(NewMon)
                Next

                Return Res
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Res = Nothing
            NewMon = Nothing
            SNMPValues = Nothing
            HW = Nothing
        End Try
    End Function

    Public Function SNMP_HW_Discover_Lenovo_BMC_Disk(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_PhysicalDisk)
        Dim SNMPWalk As List(Of SNMP_Walk_Data)
        Try
            If (Cred.Timeout = 0) Then
                Cred.Timeout = 10000
            End If
            ' This root ends one level above the table entry the parser matches as
            ' "…12.2.1.<column>.". Any walked rows outside that entry match no case and are
            ' dropped.
            SNMPWalk = NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.12.2", Cred, Cred.Timeout, SNMPWalkMethod.SNMPv1)
            If IsNothing(SNMPWalk) = False Then
                ' we walked successfully now lets convert the walk to physical disks
                Return WalkTo_HW_Lenovo_BMC_Disk(SNMPWalk)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SNMPWalk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only three columns are read. Column 1 creates the disk, column 2 sets Name, and column 3
    ''' sets StatusString. Column 3 is a status here rather than a reading as in the sensor tables.
    ''' </summary>
    Public Function WalkTo_HW_Lenovo_BMC_Disk(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_PhysicalDisk)
        Dim Res As New List(Of Asset_HW_PhysicalDisk)
        Try
            If (IsNothing(WalkData) = False) Then
                For Each line In WalkData
                    If (line.OID.StartsWith(".") = True) Then
                        line.OID = Strings.Right(line.OID, line.OID.Length - 1)
                    End If

                    Dim SplitValue() As String
                    SplitValue = Split(line.OID, ".")

                    Dim ind As Long

                    Select Case True
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.12.2.1.1."))
                            'everytime we find a new index we have to add a new hardware item to the collection
                            Dim New_HW As New Asset_HW_PhysicalDisk
                            New_HW.Index = line.Value
                            Res.Add(New_HW)
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.12.2.1.2."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_PhysicalDisk = Res.Find(Function(p) p.Index = ind)
                            New_HW.Name = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.12.2.1.3."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_PhysicalDisk = Res.Find(Function(p) p.Index = ind)
                            ' With "…12.2.1.3.5", the status goes to the disk whose index value is
                            ' 5. A missing disk makes the parse return Nothing.
                            New_HW.StatusString = line.Value.ToString()
                    End Select
                Next
                Return Res
            Else
                Return Res
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Lenovo BMC HW FAN Discover"

    ''' <summary>
    ''' Fan discovery returns one monitor per fan row, typed Lenovo_BMC_HW_PhysicalFAN, with the
    ''' same agent check and failure results as the other entries.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_FAN(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim Res As ArrayList
        Dim NewMon As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim HW As List(Of Asset_HW_FAN)
        Try
            Res = New ArrayList
            If (Not String.IsNullOrEmpty(NetworkAgentID)) Then
                If (NetworkAgentExist(NetworkAgentID) = False) Then
                    Return Res
                End If
            End If

            HW = SNMP_HW_Discover_Lenovo_BMC_FAN(NetworkAgentID, IPAddress, Cred)
            If (IsNothing(HW) = False) Then
                For Each _hw As Asset_HW_FAN In HW
                    NewMon = New SNMPMonitorConfiguration
                    NewMon.MonAgentType = MonitorAgentType.SNMP
                    NewMon.MonType = MonitorType.Lenovo_BMC_HW_PhysicalFAN
                    NewMon.OID = _hw.Index
                    NewMon.Description = _hw.Name
                    NewMon.Active = True
                    Res.Add(NewMon)
                Next

                Return Res
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Res = Nothing
            NewMon = Nothing
            SNMPValues = Nothing
            HW = Nothing
        End Try
    End Function

    Public Function SNMP_HW_Discover_Lenovo_BMC_FAN(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_FAN)
        Dim SNMPWalk As List(Of SNMP_Walk_Data)
        Try
            If (Cred.Timeout = 0) Then
                Cred.Timeout = 10000
            End If
            ' The walk root is the fan table entry, so its rows carry the "…3.2.1.<column>."
            ' prefixes tested below.
            SNMPWalk = NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.3.2.1", Cred, Cred.Timeout, SNMPWalkMethod.SNMPv1)
            If IsNothing(SNMPWalk) = False Then
                ' we walked successfully now lets convert the walk to fans
                Return WalkTo_HW_Lenovo_BMC_FAN(SNMPWalk)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SNMPWalk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Column 1 creates a fan, column 2 sets Name, and column 10 sets StatusString. Other columns
    ''' are skipped, so no speed reading is kept.
    ''' </summary>
    Public Function WalkTo_HW_Lenovo_BMC_FAN(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_FAN)
        Dim Res As New List(Of Asset_HW_FAN)
        Try
            If (IsNothing(WalkData) = False) Then
                For Each line In WalkData
                    If (line.OID.StartsWith(".") = True) Then
                        line.OID = Strings.Right(line.OID, line.OID.Length - 1)
                    End If

                    Dim SplitValue() As String
                    SplitValue = Split(line.OID, ".")

                    Dim ind As Long

                    Select Case True
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.3.2.1.1."))
                            'everytime we find a new index we have to add a new hardware item to the collection
                            Dim New_HW As New Asset_HW_FAN
                            New_HW.Index = line.Value
                            Res.Add(New_HW)
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.3.2.1.2."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_FAN = Res.Find(Function(p) p.Index = ind)
                            New_HW.Name = line.Value.ToString()
                        ' The row suffix, such as 4 in "…3.2.1.10.4", picks the fan created from
                        ' index value 4.
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.3.2.1.10."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_FAN = Res.Find(Function(p) p.Index = ind)
                            New_HW.StatusString = line.Value.ToString()
                    End Select
                Next
                Return Res
            Else
                Return Res
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Lenovo BMC HW CPU Discover"

    ''' <summary>
    ''' Processor discovery returns one Lenovo_BMC_HW_Processor monitor per processor row, an empty
    ''' list for an unknown non-empty agent, or Nothing on failure.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWLenovo_BMC_CPU(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim Res As ArrayList
        Dim NewMon As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim HW As List(Of Asset_HW_Processor)
        Try
            Res = New ArrayList
            If (Not String.IsNullOrEmpty(NetworkAgentID)) Then
                If (NetworkAgentExist(NetworkAgentID) = False) Then
                    Return Res
                End If
            End If

            ' first we check all physical processors
            HW = SNMP_HW_Discover_Lenovo_BMC_CPU(NetworkAgentID, IPAddress, Cred)
            ' The processor walk is the only discovery step here, and its result alone decides
            ' between Nothing and a populated list.
            If (IsNothing(HW) = False) Then
                For Each _hw As Asset_HW_Processor In HW
                    NewMon = New SNMPMonitorConfiguration
                    NewMon.MonAgentType = MonitorAgentType.SNMP
                    NewMon.MonType = MonitorType.Lenovo_BMC_HW_Processor
                    NewMon.OID = _hw.Index
                    NewMon.Description = _hw.Name
                    NewMon.Active = True
                    Res.Add(NewMon)
                Next

                Return Res
            Else
                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        Finally
            Res = Nothing
            NewMon = Nothing
            SNMPValues = Nothing
            HW = Nothing
        End Try
    End Function

    Public Function SNMP_HW_Discover_Lenovo_BMC_CPU(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_Processor)
        Dim SNMPWalk As List(Of SNMP_Walk_Data)
        Try
            If (Cred.Timeout = 0) Then
                Cred.Timeout = 10000
            End If
            ' The walk root is the processor table entry, whose columns 1, 2, 3, 7 and 11 the
            ' parser reads.
            SNMPWalk = NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.5.20.1", Cred, Cred.Timeout, SNMPWalkMethod.SNMPv1)
            If IsNothing(SNMPWalk) = False Then
                ' we walked successfully now lets convert the walk to processors
                Return WalkTo_HW_Lenovo_BMC_CPU(SNMPWalk)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SNMPWalk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Column 1 creates a processor. Columns 2, 3, 7 and 11 fill Name, ClockSpeed, Cores and
    ''' StatusString, matched by the last OID component. Null input gives an empty list.
    ''' </summary>
    Public Function WalkTo_HW_Lenovo_BMC_CPU(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_Processor)
        Dim Res As New List(Of Asset_HW_Processor)
        Try
            If (IsNothing(WalkData) = False) Then
                For Each line In WalkData
                    If (line.OID.StartsWith(".") = True) Then
                        line.OID = Strings.Right(line.OID, line.OID.Length - 1)
                    End If

                    Dim SplitValue() As String
                    SplitValue = Split(line.OID, ".")

                    Dim ind As Long

                    Select Case True
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.1."))
                            'everytime we find a new index we have to add a new hardware item to the collection
                            Dim New_HW As New Asset_HW_Processor
                            New_HW.Index = line.Value
                            Res.Add(New_HW)
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.2."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Processor = Res.Find(Function(p) p.Index = ind)
                            New_HW.Name = line.Value.ToString()
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.3."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Processor = Res.Find(Function(p) p.Index = ind)
                            ' ClockSpeed and Cores take the raw walk value without ToString, so
                            ' their conversion rests on the property types.
                            New_HW.ClockSpeed = line.Value
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.7."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Processor = Res.Find(Function(p) p.Index = ind)
                            New_HW.Cores = line.Value
                        Case (line.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.11."))
                            ind = SplitValue(SplitValue.Length - 1)
                            Dim New_HW As Asset_HW_Processor = Res.Find(Function(p) p.Index = ind)
                            ' The column 11 prefix cannot be caught by the column 1 case because
                            ' that prefix ends in "1.", so status rows reach this branch.
                            New_HW.StatusString = line.Value.ToString()
                    End Select
                Next
                Return Res
            Else
                Return Res
            End If
        Catch ex As Exception
            ' Any exception, including a failed Long conversion or a lookup for a missing
            ' processor, returns Nothing explicitly. This is the same outcome the other parsers
            ' reach through their empty Catch blocks.
            Return Nothing
        End Try
    End Function

#End Region

End Module
