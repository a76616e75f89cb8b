''' <summary>
''' Discovers a server's hardware components over SNMP and turns them into monitor configurations,
''' with one set of three functions for each of memory, disk, power supply, temperature, fan and
''' voltage. Each NetworkAgent_Discover function checks the agent and calls its SNMP_HW_Discover
''' function. That function walks one subtree through NetworkAgentService and hands the rows to its
''' WalkTo parser. The parser builds one asset object per index-column row and fills the other
''' columns into it by matching the row's last OID segment, so index rows must precede the other
''' columns in the walk. The discover function then maps each asset to an active SNMP monitor
''' configuration.
''' </summary>
Module NetworkAgent_DiscoverHostRessourcesHWIBM
    ''' <summary>
    ''' Returns one of three kinds of result. A non-empty agent ID that NetworkAgentExist rejects
    ''' gives an empty ArrayList. A walk or parse that yields Nothing, or any exception, gives
    ''' Nothing. Otherwise the result holds one SNMPMonitorConfiguration per memory entry found.
    ''' </summary>
    Function NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_Mem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim mReturn As ArrayList
        Dim MConfig As PelbeVel.SNMPMonitorConfiguration
        Dim mValues As List(Of PelbeVel.SNMP_Data_Value)
        Dim R As List(Of PelbeVel.Asset_HW_Memory)
        Try

            mReturn = New ArrayList
            ' An empty or null agent ID skips the existence check, and the walk is still attempted
            ' with that ID.
            If String.IsNullOrEmpty(NetworkAgentID) = False Then
                If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = False Then
                    Return mReturn
                End If
            End If
            R = SNMP_HW_Discover_IBM_IMM_Memory(NetworkAgentID, IPAddress, Cred)
            ' R is Nothing when the walk returned nothing or the parser caught an exception. An
            ' empty list means the walk succeeded with no index rows, and it produces an empty
            ' ArrayList rather than Nothing.
            If IsNothing(R) = False Then
                For Each m As PelbeVel.Asset_HW_Memory In R
                    MConfig = New PelbeVel.SNMPMonitorConfiguration
                    MConfig.MonAgentType = PelbeVel.MonitorAgentType.SNMP
                    MConfig.MonType = PelbeVel.MonitorType.IBM_IMM_Memory
                    ' The OID field receives the row index (for example 3), not a full OID.
                    ' Description takes the Name column, which stays unset when no name row
                    ' matched that index.
                    MConfig.OID = m.Index
                    MConfig.Description = m.Name
                    MConfig.Active = True
                    mReturn.Add(MConfig)
                Next

                ' The caller gets the filled list even though Finally clears mReturn next, because
                ' the returned reference is taken when Return runs, before Finally.
                Return mReturn
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' Clearing these locals cannot change what was returned or alter the objects already
            ' handed to the caller.
            mReturn = Nothing
            MConfig = Nothing
            mValues = Nothing
            R = Nothing
        End Try
    End Function
    Function SNMP_HW_Discover_IBM_IMM_Memory(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As List(Of PelbeVel.Asset_HW_Memory)
        Dim rd As List(Of PelbeVel.SNMP_Walk_Data)
        Try
            ' A zero timeout is replaced with 10000 before the walk. Any non-zero value is passed
            ' through unchanged.
            If Cred.Timeout = 0 Then
                Cred.Timeout = 10000
            End If
            ' The rows returned for this subtree go unchanged to the parser. A Nothing result from
            ' the walk is passed on as Nothing, and it is not treated as an empty result.
            rd = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.5.21.1", Cred, Cred.Timeout, 1)
            If Not (IsNothing(rd)) Then
                Return WalkTo_HW_IBM_IMM_Memory(rd)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            rd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Parses the walk in one pass, in the order the rows arrive. Index rows create entries. Name,
    ''' serial and status rows look up an existing entry by index. If such a row arrives for an
    ''' index not yet created, Find returns Nothing and setting the property throws. The empty Catch
    ''' then ends the function without a Return, so it yields Nothing and not a partial list.
    ''' </summary>
    Function WalkTo_HW_IBM_IMM_Memory(ByVal WalkData As List(Of PelbeVel.SNMP_Walk_Data)) As List(Of PelbeVel.Asset_HW_Memory)
        Dim m_Out As New List(Of PelbeVel.Asset_HW_Memory)
        Try

            If Not IsNothing(WalkData) Then
                For Each c As PelbeVel.SNMP_Walk_Data In WalkData


                    ' Strips one leading dot so that both the ".1.3..." and "1.3..." forms of an
                    ' OID match the prefixes below.
                    If c.OID.StartsWith(".") Then c.OID = Microsoft.VisualBasic.Right(c.OID, c.OID.Length - 1)
                    ' The last element is the row key. For example,
                    ' "1.3.6.1.4.1.2.3.51.3.1.5.21.1.2.3" splits so that OIDArr(OIDArr.Length - 1)
                    ' is "3".
                    Dim OIDArr As String() = Split(c.OID, ".")
                    ' Try match Index

                    Select Case True
                        ' Select Case True runs the first case whose prefix matches. Each prefix
                        ' ends in a dot, so column 1 does not also catch columns that begin with
                        ' 1, such as 10 or 11. Rows that match no prefix are skipped.
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.5.21.1.1.") 'Index
                            Dim m As New PelbeVel.Asset_HW_Memory
                            ' Index comes from the cell value, not from the OID suffix. The later
                            ' lookups therefore find this entry only when the device reports the
                            ' same number in both. A non-numeric value throws and ends parsing.
                            m.Index = CType(c.Value, Integer)
                            m_Out.Add(m)
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.5.21.1.2.") 'Name
                            ' The string suffix converts implicitly to Long, and Find returns the
                            ' first entry whose Index equals it. Duplicate index values would
                            ' leave later duplicates unreachable.
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Memory = m_Out.Find(Function(o) o.Index = idx)
                            p.Name = c.Value.ToString
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.5.21.1.4.") 'Serialnumber
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Memory = m_Out.Find(Function(o) o.Index = idx)
                            p.SerialNumber = c.Value.ToString
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.5.21.1.8.") 'Status
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Memory = m_Out.Find(Function(o) o.Index = idx)
                            p.StatusString = c.Value.ToString
                    End Select
                Next

                Return m_Out

            Else
                ' A Nothing WalkData yields an empty list here, unlike a parsing exception, which
                ' yields Nothing.
                Return m_Out
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Follows the memory discovery step for step. An unknown agent gives an empty ArrayList, any
    ''' failure gives Nothing, and otherwise the list holds one active disk configuration per parsed
    ''' disk.
    ''' </summary>
    Function NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_Disk(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim mReturn As ArrayList
        Dim MConfig As PelbeVel.SNMPMonitorConfiguration
        Dim mValues As List(Of PelbeVel.SNMP_Data_Value)
        Dim R As List(Of PelbeVel.Asset_HW_PhysicalDisk)
        Try

            mReturn = New ArrayList
            If String.IsNullOrEmpty(NetworkAgentID) = False Then
                If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = False Then
                    Return mReturn
                End If
            End If
            R = SNMP_HW_Discover_IBM_IMM_Disk(NetworkAgentID, IPAddress, Cred)
            ' An empty disk list gives an empty ArrayList. Only a Nothing from the walk or the
            ' parser gives Nothing.
            If IsNothing(R) = False Then
                For Each m As PelbeVel.Asset_HW_PhysicalDisk In R
                    MConfig = New PelbeVel.SNMPMonitorConfiguration
                    MConfig.MonAgentType = PelbeVel.MonitorAgentType.SNMP
                    MConfig.MonType = PelbeVel.MonitorType.IBM_IMM_Disk
                    ' As with memory, the OID field holds the disk's row index taken from the
                    ' index column.
                    MConfig.OID = m.Index
                    MConfig.Description = m.Name
                    MConfig.Active = True
                    mReturn.Add(MConfig)
                Next

                Return mReturn
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            mReturn = Nothing
            MConfig = Nothing
            mValues = Nothing
            R = Nothing
        End Try
    End Function
    Function SNMP_HW_Discover_IBM_IMM_Disk(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As List(Of PelbeVel.Asset_HW_PhysicalDisk)
        Dim rd As List(Of PelbeVel.SNMP_Walk_Data)
        Try
            ' A zero timeout defaults to 10000 here too, so each discovery walk applies the same
            ' default.
            If Cred.Timeout = 0 Then
                Cred.Timeout = 10000
            End If
            rd = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.12.2.1", Cred, Cred.Timeout, 1)
            If Not (IsNothing(rd)) Then
                Return WalkTo_HW_IBM_IMM_Disk(rd)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            rd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads three disk columns: index, name and status. The ordering rule of the memory parser
    ''' holds here. A name or status row whose suffix has no earlier index entry makes the function
    ''' return Nothing.
    ''' </summary>
    Function WalkTo_HW_IBM_IMM_Disk(ByVal WalkData As List(Of PelbeVel.SNMP_Walk_Data)) As List(Of PelbeVel.Asset_HW_PhysicalDisk)
        Dim m_Out As New List(Of PelbeVel.Asset_HW_PhysicalDisk)
        Try

            If Not IsNothing(WalkData) Then
                For Each c As PelbeVel.SNMP_Walk_Data In WalkData


                    If c.OID.StartsWith(".") Then c.OID = Microsoft.VisualBasic.Right(c.OID, c.OID.Length - 1)
                    Dim OIDArr As String() = Split(c.OID, ".")
                    ' Try match Index

                    Select Case True
                        ' Creating entries only in this case means the disk list length equals the
                        ' number of index-column rows in the walk.
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.12.2.1.1.") 'Index
                            Dim m As New PelbeVel.Asset_HW_PhysicalDisk
                            m.Index = CType(c.Value, Integer)
                            m_Out.Add(m)

                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.12.2.1.2.") 'Name
                            ' The key is the OID's last segment. For
                            ' "1.3.6.1.4.1.2.3.51.3.1.12.2.1.2.5", OIDArr's last element is "5"
                            ' and the lookup finds the entry whose Index is 5.
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_PhysicalDisk = m_Out.Find(Function(o) o.Index = idx)
                            p.Name = c.Value.ToString


                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.12.2.1.3.") 'Status

                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_PhysicalDisk = m_Out.Find(Function(o) o.Index = idx)
                            p.StatusString = c.Value.ToString


                    End Select
                Next

                Return m_Out

            Else
                Return m_Out
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Uses the same flow as the other discover functions, producing one active power supply
    ''' configuration per parsed entry, or Nothing on failure.
    ''' </summary>
    Function NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_PSU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim mReturn As ArrayList
        Dim MConfig As PelbeVel.SNMPMonitorConfiguration
        Dim mValues As List(Of PelbeVel.SNMP_Data_Value)
        Dim R As List(Of PelbeVel.Asset_HW_PowerSupply)
        Try

            mReturn = New ArrayList
            If String.IsNullOrEmpty(NetworkAgentID) = False Then
                If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = False Then
                    Return mReturn
                End If
            End If
            ' The credential passed on here may already carry the defaulted timeout if the same
            ' object went through another discovery first.
            R = SNMP_HW_Discover_IBM_IMM_PSU(NetworkAgentID, IPAddress, Cred)
            If IsNothing(R) = False Then
                For Each m As PelbeVel.Asset_HW_PowerSupply In R
                    MConfig = New PelbeVel.SNMPMonitorConfiguration
                    MConfig.MonAgentType = PelbeVel.MonitorAgentType.SNMP
                    MConfig.MonType = PelbeVel.MonitorType.IBM_IMM_PSU
                    ' The OID field takes the power supply's row index, and Description takes its
                    ' Name column.
                    MConfig.OID = m.Index
                    MConfig.Description = m.Name
                    MConfig.Active = True
                    mReturn.Add(MConfig)
                Next

                Return mReturn
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            mReturn = Nothing
            MConfig = Nothing
            mValues = Nothing
            R = Nothing
        End Try
    End Function
    Function SNMP_HW_Discover_IBM_IMM_PSU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As List(Of PelbeVel.Asset_HW_PowerSupply)
        Dim rd As List(Of PelbeVel.SNMP_Walk_Data)
        Try
            If Cred.Timeout = 0 Then
                Cred.Timeout = 10000
            End If
            ' Returns Nothing both when the walk gives no data and when anything in it throws, so
            ' the caller cannot tell these cases apart.
            rd = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.11.2.1", Cred, Cred.Timeout, 1)
            If Not (IsNothing(rd)) Then
                Return WalkTo_HW_IBM_IMM_PSU(rd)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            rd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads five power supply columns, the most of any parser here: index, name, part number,
    ''' serial number and status. Each row after an index row updates an entry that must already
    ''' exist.
    ''' </summary>
    Function WalkTo_HW_IBM_IMM_PSU(ByVal WalkData As List(Of PelbeVel.SNMP_Walk_Data)) As List(Of PelbeVel.Asset_HW_PowerSupply)
        Dim m_Out As New List(Of PelbeVel.Asset_HW_PowerSupply)
        Try

            If Not IsNothing(WalkData) Then
                For Each c As PelbeVel.SNMP_Walk_Data In WalkData


                    If c.OID.StartsWith(".") Then c.OID = Microsoft.VisualBasic.Right(c.OID, c.OID.Length - 1)
                    Dim OIDArr As String() = Split(c.OID, ".")
                    ' Try match Index

                    Select Case True
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.1.") 'Index
                            Dim m As New PelbeVel.Asset_HW_PowerSupply
                            ' A non-numeric index value throws during conversion, and the function
                            ' then returns Nothing.
                            m.Index = CType(c.Value, Integer)
                            m_Out.Add(m)
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.2.") 'Name
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_PowerSupply = m_Out.Find(Function(o) o.Index = idx)
                            p.Name = c.Value.ToString
                        ' No case exists for column 4, so those rows match nothing and are
                        ' dropped.
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.3.") 'PartNumber
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_PowerSupply = m_Out.Find(Function(o) o.Index = idx)
                            p.Partnumber = c.Value.ToString
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.5.") 'SerialNumber
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_PowerSupply = m_Out.Find(Function(o) o.Index = idx)
                            p.SerialNumber = c.Value.ToString
                        ' Status is stored as the cell's text and is not parsed into a code.
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.6.") 'Status
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_PowerSupply = m_Out.Find(Function(o) o.Index = idx)
                            p.StatusString = c.Value.ToString
                    End Select
                Next

                Return m_Out

            Else
                Return m_Out
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds one active temperature monitor configuration per parsed sensor. An unknown non-empty
    ''' agent ID returns an empty ArrayList before any walk is made.
    ''' </summary>
    Function NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_Temp(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim mReturn As ArrayList
        Dim MConfig As PelbeVel.SNMPMonitorConfiguration
        Dim mValues As List(Of PelbeVel.SNMP_Data_Value)
        Dim R As List(Of PelbeVel.Asset_HW_Temp)
        Try

            mReturn = New ArrayList
            If String.IsNullOrEmpty(NetworkAgentID) = False Then
                If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = False Then
                    Return mReturn
                End If
            End If
            R = SNMP_HW_Discover_IBM_IMM_Temp(NetworkAgentID, IPAddress, Cred)
            If IsNothing(R) = False Then
                For Each m As PelbeVel.Asset_HW_Temp In R
                    MConfig = New PelbeVel.SNMPMonitorConfiguration
                    MConfig.MonAgentType = PelbeVel.MonitorAgentType.SNMP
                    MConfig.MonType = PelbeVel.MonitorType.IBM_IMM_Temp
                    ' The OID field holds the sensor's row index. Reading Value is left to
                    ' whatever consumes the configuration.
                    MConfig.OID = m.Index
                    MConfig.Description = m.Name
                    MConfig.Active = True
                    mReturn.Add(MConfig)
                Next

                Return mReturn
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            mReturn = Nothing
            MConfig = Nothing
            mValues = Nothing
            R = Nothing
        End Try
    End Function
    Function SNMP_HW_Discover_IBM_IMM_Temp(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As List(Of PelbeVel.Asset_HW_Temp)
        Dim rd As List(Of PelbeVel.SNMP_Walk_Data)
        Try
            If Cred.Timeout = 0 Then
                Cred.Timeout = 10000
            End If
            ' Zero timeouts are replaced before this call, so the walk always receives a non-zero
            ' timeout.
            rd = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.1.2.1", Cred, Cred.Timeout, 1)
            If Not (IsNothing(rd)) Then
                Return WalkTo_HW_IBM_IMM_Temp(rd)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            rd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads index, name, reading and status for each temperature sensor. The same rule applies as
    ''' in the other parsers: rows arrive in walk order, and a row for an unseen index ends parsing
    ''' with Nothing.
    ''' </summary>
    Function WalkTo_HW_IBM_IMM_Temp(ByVal WalkData As List(Of PelbeVel.SNMP_Walk_Data)) As List(Of PelbeVel.Asset_HW_Temp)
        Dim m_Out As New List(Of PelbeVel.Asset_HW_Temp)
        Try

            If Not IsNothing(WalkData) Then
                For Each c As PelbeVel.SNMP_Walk_Data In WalkData


                    If c.OID.StartsWith(".") Then c.OID = Microsoft.VisualBasic.Right(c.OID, c.OID.Length - 1)
                    Dim OIDArr As String() = Split(c.OID, ".")
                    ' Try match Index

                    Select Case True
                        ' The trailing dot keeps status rows out of this case. For example,
                        ' "...2.1.11.4" starts with "...2.1.1" but not with "...2.1.1.", so it
                        ' reaches the status case.
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.1.2.1.1.") 'Index
                            Dim m As New PelbeVel.Asset_HW_Temp
                            m.Index = CType(c.Value, Integer)
                            m_Out.Add(m)

                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.1.2.1.2.") 'Name
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Temp = m_Out.Find(Function(o) o.Index = idx)
                            p.Name = c.Value.ToString
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.1.2.1.3.") 'Value
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Temp = m_Out.Find(Function(o) o.Index = idx)
                            ' The reading is converted to Integer exactly as reported, with no
                            ' scaling. A non-numeric reading throws, and the function returns
                            ' Nothing.
                            p.Value = CType(c.Value, Integer)


                        ' Status comes from column 11. Columns 4 through 10 match no case and are
                        ' ignored.
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.1.2.1.11.") 'Status
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Temp = m_Out.Find(Function(o) o.Index = idx)
                            p.StatusString = c.Value.ToString


                    End Select
                Next

                Return m_Out

            Else
                Return m_Out
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds one active fan monitor configuration per parsed fan, with the same empty-list versus
    ''' Nothing outcomes as the other discover functions.
    ''' </summary>
    Function NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_FAN(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim mReturn As ArrayList
        Dim MConfig As PelbeVel.SNMPMonitorConfiguration
        Dim mValues As List(Of PelbeVel.SNMP_Data_Value)
        Dim R As List(Of PelbeVel.Asset_HW_FAN)
        Try

            mReturn = New ArrayList
            If String.IsNullOrEmpty(NetworkAgentID) = False Then
                If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = False Then
                    Return mReturn
                End If
            End If
            R = SNMP_HW_Discover_IBM_IMM_FAN(NetworkAgentID, IPAddress, Cred)
            If IsNothing(R) = False Then
                For Each m As PelbeVel.Asset_HW_FAN In R
                    MConfig = New PelbeVel.SNMPMonitorConfiguration
                    MConfig.MonAgentType = PelbeVel.MonitorAgentType.SNMP
                    MConfig.MonType = PelbeVel.MonitorType.IBM_IMM_FAN
                    ' The fan's row index goes into the OID field, and its Name column goes into
                    ' Description.
                    MConfig.OID = m.Index
                    MConfig.Description = m.Name
                    MConfig.Active = True
                    mReturn.Add(MConfig)
                Next

                Return mReturn
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            mReturn = Nothing
            MConfig = Nothing
            mValues = Nothing
            R = Nothing
        End Try
    End Function
    Function SNMP_HW_Discover_IBM_IMM_FAN(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As List(Of PelbeVel.Asset_HW_FAN)
        Dim rd As List(Of PelbeVel.SNMP_Walk_Data)
        Try
            If Cred.Timeout = 0 Then
                Cred.Timeout = 10000
            End If
            ' The rows for this fan subtree are parsed only when the walk returns a list. A
            ' Nothing from the walk skips parsing.
            rd = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.3.2.1", Cred, Cred.Timeout, 1)
            If Not (IsNothing(rd)) Then
                Return WalkTo_HW_IBM_IMM_FAN(rd)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            rd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads only index, name and status for each fan. No speed or reading column is parsed.
    ''' </summary>
    Function WalkTo_HW_IBM_IMM_FAN(ByVal WalkData As List(Of PelbeVel.SNMP_Walk_Data)) As List(Of PelbeVel.Asset_HW_FAN)
        Dim m_Out As New List(Of PelbeVel.Asset_HW_FAN)
        Try

            If Not IsNothing(WalkData) Then
                For Each c As PelbeVel.SNMP_Walk_Data In WalkData


                    If c.OID.StartsWith(".") Then c.OID = Microsoft.VisualBasic.Right(c.OID, c.OID.Length - 1)
                    Dim OIDArr As String() = Split(c.OID, ".")
                    ' Try match Index

                    Select Case True
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.3.2.1.1.") 'Index
                            Dim m As New PelbeVel.Asset_HW_FAN
                            ' Each index row adds a new entry, even when its value repeats an
                            ' earlier one.
                            m.Index = CType(c.Value, Integer)
                            m_Out.Add(m)

                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.3.2.1.2.") 'Name
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_FAN = m_Out.Find(Function(o) o.Index = idx)
                            p.Name = c.Value.ToString

                        ' Status is read from column 10. Columns 3 to 9 fall through every case.
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.3.2.1.10.") 'Status
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_FAN = m_Out.Find(Function(o) o.Index = idx)
                            p.StatusString = c.Value.ToString


                    End Select
                Next

                Return m_Out

            Else
                Return m_Out
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Builds one active voltage monitor configuration per parsed sensor, returning Nothing when
    ''' the walk or parsing fails.
    ''' </summary>
    Function NetworkAgent_DiscoverHostResoucesHWHIBM_IMM_Voltage(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim mReturn As ArrayList
        Dim MConfig As PelbeVel.SNMPMonitorConfiguration
        Dim mValues As List(Of PelbeVel.SNMP_Data_Value)
        Dim R As List(Of PelbeVel.Asset_HW_Voltage)
        Try

            mReturn = New ArrayList
            If String.IsNullOrEmpty(NetworkAgentID) = False Then
                If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = False Then
                    Return mReturn
                End If
            End If
            R = SNMP_HW_Discover_IBM_IMM_Voltage(NetworkAgentID, IPAddress, Cred)
            If IsNothing(R) = False Then
                For Each m As PelbeVel.Asset_HW_Voltage In R
                    MConfig = New PelbeVel.SNMPMonitorConfiguration
                    MConfig.MonAgentType = PelbeVel.MonitorAgentType.SNMP
                    MConfig.MonType = PelbeVel.MonitorType.IBM_IMM_Voltage
                    ' The OID field holds the voltage sensor's row index, matching the other
                    ' hardware kinds.
                    MConfig.OID = m.Index
                    MConfig.Description = m.Name
                    MConfig.Active = True
                    mReturn.Add(MConfig)
                Next

                Return mReturn
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            mReturn = Nothing
            MConfig = Nothing
            mValues = Nothing
            R = Nothing
        End Try
    End Function
    Function SNMP_HW_Discover_IBM_IMM_Voltage(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As List(Of PelbeVel.Asset_HW_Voltage)
        Dim rd As List(Of PelbeVel.SNMP_Walk_Data)
        Try
            If Cred.Timeout = 0 Then
                Cred.Timeout = 10000
            End If
            ' This walk starts one level above the table prefixes that the parser matches. Rows
            ' outside the "...2.2.1." columns can therefore come back, and they are dropped
            ' because no case matches them.
            rd = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.2", Cred, Cred.Timeout, 1)
            If Not (IsNothing(rd)) Then
                Return WalkTo_HW_IBM_IMM_Voltage(rd)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            rd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads index, name, reading and status for each voltage sensor. A row for an index not yet
    ''' seen makes the function return Nothing.
    ''' </summary>
    Function WalkTo_HW_IBM_IMM_Voltage(ByVal WalkData As List(Of PelbeVel.SNMP_Walk_Data)) As List(Of PelbeVel.Asset_HW_Voltage)
        Dim m_Out As New List(Of PelbeVel.Asset_HW_Voltage)
        Try

            If Not IsNothing(WalkData) Then
                For Each c As PelbeVel.SNMP_Walk_Data In WalkData


                    If c.OID.StartsWith(".") Then c.OID = Microsoft.VisualBasic.Right(c.OID, c.OID.Length - 1)
                    Dim OIDArr As String() = Split(c.OID, ".")
                    ' Try match Index

                    Select Case True
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.") 'Index
                            Dim m As New PelbeVel.Asset_HW_Voltage
                            m.Index = CType(c.Value, Integer)
                            m_Out.Add(m)

                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.2.2.1.2.") 'Name
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Voltage = m_Out.Find(Function(o) o.Index = idx)
                            p.Name = c.Value.ToString
                        ' Column 3 holds the reading, which is matched before the status column.
                        ' The trailing dot keeps column 3 from matching anything else.
                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.2.2.1.3.") 'Value
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Voltage = m_Out.Find(Function(o) o.Index = idx)
                            ' Unlike temperature, the reading is converted to Long. A non-numeric
                            ' value still throws, and the function returns Nothing.
                            p.Value = CType(c.Value, Long)


                        Case c.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.2.2.1.11.") 'Status
                            Dim idx As Long = OIDArr(OIDArr.Length - 1)
                            Dim p As PelbeVel.Asset_HW_Voltage = m_Out.Find(Function(o) o.Index = idx)
                            p.StatusString = c.Value.ToString


                    End Select
                Next

                Return m_Out

            Else
                ' Nothing WalkData gives an empty list. Only an exception inside the loop makes
                ' this parser return Nothing.
                Return m_Out
            End If
        Catch ex As Exception

        End Try
    End Function

End Module
