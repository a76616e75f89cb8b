' Reads a device's stored SNMP interface rows and polls live interface counters through a network
' agent. The two list builders call SNMPGetAllInterfacesByDatasetData, which converts the device
' address with INET_ATON, queries ServerDBlog and logs the row count. They then map each row's
' columns by position into SNMP_Interface or SNMP_Interface_status objects.
' getSNMP_IfInterfaceHighPerfCounterNetworkAgent issues one agent SNMP get per listed
' ifTable/ifXTable OID for a single ifIndex, converts each reply by its SNMP data type and stores
' it in an SNMP_IfIndexOperationalStatus, calling getSNMP_IfHighSpeedNetworkAgent to replace the
' speed of fast links. Most failures are swallowed and come back as Nothing or a False status
' rather than as exceptions.
Imports PelbeVel

Module SNMPInterfaces
    ''' <summary>
    ''' Builds one SNMP_Interface per stored row for the device. If the lookup returns Nothing, the
    ''' result is an empty list. If any row conversion throws, the empty Catch lets the function end
    ''' without a Return, so VB hands back Nothing instead of a partial list.
    ''' </summary>
    Function getAllSNMPInterfacesByList(ByVal device As String) As List(Of SNMP_Interface)
        Dim returnData As New List(Of SNMP_Interface)
        Try
            Dim ds As DataSetData = SNMPGetAllInterfacesByDatasetData(device)
            If Not IsNothing(ds) Then
                If Not IsNothing(ds.Data) Then
                    Dim mydt As DataSet = ds.Data
                    ' Only the first table is read, and columns are taken by position, so the
                    ' query's column order must match these indexes; position 4 is not read.
                    For Each row As DataRow In mydt.Tables(0).Rows
                        Dim myInterface As New SNMP_Interface
                        With myInterface
                            ' Numeric fields are left at their defaults when the column is DBNull,
                            ' while string fields are set to "" so callers never see Nothing for
                            ' them.
                            If Not IsDBNull(row(0)) Then .IfIndex = row(0)
                            If Not IsDBNull(row(1)) Then .IfDescr = row(1).ToString Else .IfDescr = ""
                            If Not IsDBNull(row(2)) Then .NodeIfName = row(2).ToString Else .NodeIfName = ""
                            If Not IsDBNull(row(3)) Then .NodeIfAlias = row(3).ToString Else .NodeIfAlias = ""
                            If Not IsDBNull(row(5)) Then .IfType = row(5)
                            If Not IsDBNull(row(6)) Then .IfMTU = row(6)
                            If Not IsDBNull(row(7)) Then .IfSpeed = row(7)
                            If Not IsDBNull(row(8)) Then .IfPhysAddress = row(8).ToString Else .IfPhysAddress = ""
                            If Not IsDBNull(row(9)) Then .IfAdminStatus = row(9)
                            If Not IsDBNull(row(10)) Then .IfOperStatus = row(10)
                            If Not IsDBNull(row(11)) Then .IfLastChange = row(11).ToString Else .IfLastChange = ""
                            If Not IsDBNull(row(12)) Then .Severity = row(12)
                            If Not IsDBNull(row(13)) Then .StatusText = row(13).ToString Else .StatusText = ""
                            If Not IsDBNull(row(14)) Then .InterfaceType = row(14)
                            ' CollectStats goes through CInt, so a stored value that cannot
                            ' convert to Integer throws and discards the whole list via the outer
                            ' Catch.
                            If Not IsDBNull(row(15)) Then .CollectStats = CInt(row(15))
                        End With
                        returnData.Add(myInterface)
                    Next
                End If
            End If
            Return returnData
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Same mapping as getAllSNMPInterfaces_StatusByList's sibling above, extended with three more
    ''' columns. It calls the same SNMPGetAllInterfacesByDatasetData lookup, so the dataset must
    ''' carry at least 19 columns; otherwise indexing row(16) to row(18) throws and the function
    ''' returns Nothing.
    ''' </summary>
    Function getAllSNMPInterfaces_StatusByList(ByVal device As String) As List(Of SNMP_Interface_status)
        Dim returnData As New List(Of SNMP_Interface_status)
        Try
            Dim ds As DataSetData = SNMPGetAllInterfacesByDatasetData(device)
            If Not IsNothing(ds) Then
                If Not IsNothing(ds.Data) Then
                    Dim mydt As DataSet = ds.Data
                    For Each row As DataRow In mydt.Tables(0).Rows
                        Dim myInterface As New SNMP_Interface_status
                        With myInterface
                            If Not IsDBNull(row(0)) Then .IfIndex = row(0)
                            If Not IsDBNull(row(1)) Then .IfDescr = row(1).ToString Else .IfDescr = ""
                            If Not IsDBNull(row(2)) Then .NodeIfName = row(2).ToString Else .NodeIfName = ""
                            If Not IsDBNull(row(3)) Then .NodeIfAlias = row(3).ToString Else .NodeIfAlias = ""
                            If Not IsDBNull(row(5)) Then .IfType = row(5)
                            If Not IsDBNull(row(6)) Then .IfMTU = row(6)
                            If Not IsDBNull(row(7)) Then .IfSpeed = row(7)
                            If Not IsDBNull(row(8)) Then .IfPhysAddress = row(8).ToString Else .IfPhysAddress = ""
                            If Not IsDBNull(row(9)) Then .IfAdminStatus = row(9)
                            If Not IsDBNull(row(10)) Then .IfOperStatus = row(10)
                            If Not IsDBNull(row(11)) Then .IfLastChange = row(11).ToString Else .IfLastChange = ""
                            If Not IsDBNull(row(12)) Then .Severity = row(12)
                            If Not IsDBNull(row(13)) Then .StatusText = row(13).ToString Else .StatusText = ""
                            If Not IsDBNull(row(14)) Then .InterfaceType = row(14)
                            If Not IsDBNull(row(15)) Then .CollectStats = CInt(row(15))
                            ' Traffic rates default to 0 when null, so a row with no stats still
                            ' yields numeric values.
                            If Not IsDBNull(row(16)) Then .ifInbps = row(16) Else .ifInbps = 0
                            If Not IsDBNull(row(17)) Then .ifOutbps = row(17) Else .ifOutbps = 0
                            ' Device has no else branch and keeps the type's default when the
                            ' column is null.
                            If Not IsDBNull(row(18)) Then .Device = row(18)
                        End With
                        returnData.Add(myInterface)
                    Next
                End If
            End If
            Return returnData
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the stored interface rows for a device, or Nothing when the lookup yields nothing or
    ''' anything throws.
    ''' </summary>
    Function SNMPGetAllInterfacesByDatasetData(ByVal device As String) As DataSetData
        Dim templdata As New DataSetData
        Try
            ' The device address string is passed through INET_ATON before the lookup, so the
            ' argument must be in the form that conversion accepts; a failure there lands in the
            ' Catch and returns Nothing.
            templdata = ServerDBlog.SNMPgetAllInterfacesByDevice(INET_ATON(device))
            If Not IsNothing(templdata) Then
                ' Reading the count dereferences Data and Tables(0). A returned object without
                ' data therefore throws, skips the log line and returns Nothing.
                Dim icount As Integer = templdata.Data.Tables(0).Rows.Count
                ServerDBlog.SendErrorMessage("SNMPGetAllInterfaces", "Device " + device + " Interfacecount is " & icount)
                Return templdata
            Else
                ServerDBlog.SendErrorMessage("SNMPGetAllInterfaces", "Device " + device + " No Interface data in database")
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' Clearing the local in Finally does not affect the caller, because the Return value
            ' has already been evaluated when Finally runs.
            templdata = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Identical flow to SNMPGetAllInterfacesByDatasetData, but it queries
    ''' SNMPgetAllInterfacesByDeviceWithStats and logs under its own source name.
    ''' </summary>
    Function SNMPGetAllInterfacesWithStatsByDatasetData(ByVal device As String) As DataSetData
        Dim templdata As New DataSetData
        Try
            templdata = ServerDBlog.SNMPgetAllInterfacesByDeviceWithStats(INET_ATON(device))
            If Not IsNothing(templdata) Then
                Dim icount As Integer = templdata.Data.Tables(0).Rows.Count
                ServerDBlog.SendErrorMessage("SNMPGetAllInterfacesWithStatsByDatasetData", "Device " + device + " Interfacecount is " & icount)
                Return templdata
            Else
                ServerDBlog.SendErrorMessage("SNMPGetAllInterfacesWithStatsByDatasetData", "Device " + device + " No Interface data in database")
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            templdata = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Polls one interface live and returns its counters, or Nothing if setup throws. OldUptime,
    ''' MonitorTime and InterfaceType are accepted but not read in this body.
    ''' </summary>
    Function getSNMP_IfInterfaceHighPerfCounterNetworkAgent(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential, ByVal Ifinterface As Integer, ByVal MonitorTime As DateTime, Optional ByVal OldUptime As Long = 0, Optional ByVal InterfaceType As Integer = 0) As SNMP_IfIndexOperationalStatus
        Dim mySNMPData As Byte()
        Try
            Dim sOID As String = ""
            Try
                Dim tempdata As Object
                Dim myData As SNMP_Data
                ' The list order matters: the .8 multicast entry must come before .9, and .12
                ' before .13, because the second of each pair is added to the first in the mapping
                ' below.
                Dim oidArray As New ArrayList

                oidArray.Add("1.3.6.1.2.1.2.2.1.5") 'ifspeed
                oidArray.Add("1.3.6.1.2.1.2.2.1.7") 'adminstatus
                oidArray.Add("1.3.6.1.2.1.2.2.1.8") 'operstatus
                oidArray.Add("1.3.6.1.2.1.2.2.1.9") 'lastchange

                oidArray.Add("1.3.6.1.2.1.31.1.1.1.6") 'ifHCInOctets counter64
                oidArray.Add("1.3.6.1.2.1.31.1.1.1.7") 'HCInUcastPkts
                oidArray.Add("1.3.6.1.2.1.31.1.1.1.8")
                oidArray.Add("1.3.6.1.2.1.31.1.1.1.9")

                oidArray.Add("1.3.6.1.2.1.2.2.1.13") 'HCInDiscards
                oidArray.Add("1.3.6.1.2.1.2.2.1.14") 'HCInErrors

                oidArray.Add("1.3.6.1.2.1.31.1.1.1.10") 'HCOutOctets
                oidArray.Add("1.3.6.1.2.1.31.1.1.1.11") 'HCOutUCastPkts
                oidArray.Add("1.3.6.1.2.1.31.1.1.1.12")
                oidArray.Add("1.3.6.1.2.1.31.1.1.1.13")

                oidArray.Add("1.3.6.1.2.1.2.2.1.19") 'outdiscards
                oidArray.Add("1.3.6.1.2.1.2.2.1.20") 'outerrors
                oidArray.Add("1.3.6.1.2.1.2.2.1.22") 'outspecific


                Dim myInterface As New SNMP_IfIndexOperationalStatus
                ' One agent get per OID, each with a 3000 timeout, so an unresponsive device can
                ' cost up to 17 × 3000 = 51000 in the agent's timeout unit.
                For u As Integer = 0 To oidArray.Count - 1
                    ' Each column OID gets the interface index appended; for ifIndex 3 the first
                    ' request is "1.3.6.1.2.1.2.2.1.5.3".
                    sOID = oidArray(u) & "." & Ifinterface

                    ' Resetting tempdata before each get means a failed or non-successful reply
                    ' assigns Nothing to the field rather than the previous OID's value.
                    tempdata = Nothing
                    Try
                        ' Any exception from the agent call is swallowed by the inner Catch, so
                        ' one bad OID does not stop the remaining gets.
                        myData = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, ipaddress, sOID, Cred, 3000)
                        If Not IsNothing(myData) Then
                            If myData.Status = True Then

                                ' Counter and gauge types are widened to Long so 64-bit HC
                                ' counters fit. Types not listed here leave tempdata as Nothing.
                                Select Case myData.DataType
                                    Case "Counter32"
                                        tempdata = CType(myData.Value, Long)
                                    Case "Counter64"
                                        tempdata = CType(myData.Value, Long)
                                    Case "Gauge32"
                                        tempdata = CType(myData.Value, Long)
                                    Case "Integer"
                                        tempdata = CType(myData.Value, Integer)
                                    Case "IPAddress"
                                        tempdata = myData.Value.ToString
                                    Case "OctetString"
                                        tempdata = myData.Value.tos
                                        If oidArray(u) = "1.3.6.1.2.1.2.2.1.6" Then
                                            tempdata = ""
                                            Dim temp As String = ""
                                            For uu As Integer = 0 To mySNMPData.Length - 1
                                                temp = Hex(mySNMPData(uu))
                                                If temp.Length <> 2 Then temp = "0" + temp
                                                tempdata = tempdata & temp & ":"
                                            Next
                                            tempdata = Left(tempdata, Len(tempdata) - 1)
                                        Else
                                            tempdata = myData.Value.ToString
                                        End If

                                    Case "Timeticks"
                                        tempdata = CType(myData.Value, Long)

                                End Select


                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    ' The reply is routed to a field by the base OID without the index suffix, so
                    ' each listed OID needs a matching Case or its value is dropped.
                    Select Case CStr(oidArray(u))
                        Case "1.3.6.1.2.1.2.2.1.1"
                            myInterface.NodeIndex = tempdata

                        Case "1.3.6.1.2.1.2.2.1.2"
                            myInterface.NodeDescr = tempdata

                        Case "1.3.6.1.2.1.2.2.1.3"
                            myInterface.NodeType = tempdata

                        Case "1.3.6.1.2.1.2.2.1.4"
                            myInterface.NodeMTU = tempdata

                        Case "1.3.6.1.2.1.2.2.1.5"
                            myInterface.NodeSpeed = tempdata

                        Case "1.3.6.1.2.1.2.2.1.6"
                            myInterface.NodePhysAddress = tempdata

                        Case "1.3.6.1.2.1.2.2.1.7"
                            myInterface.NodeAdminStatus = tempdata

                        Case "1.3.6.1.2.1.2.2.1.8"
                            myInterface.NodeOperStatus = tempdata

                        Case "1.3.6.1.2.1.2.2.1.9"
                            myInterface.NodeLastChange = tempdata

                        Case "1.3.6.1.2.1.2.2.1.10"
                            myInterface.NodeIfInOctets = tempdata

                        Case "1.3.6.1.2.1.2.2.1.11"
                            myInterface.NodeIfInUcastPkts = tempdata

                        Case "1.3.6.1.2.1.2.2.1.12"
                            myInterface.NodeIfInNUcastPkts = tempdata

                        Case "1.3.6.1.2.1.2.2.1.13"
                            myInterface.NodeIfInDiscards = tempdata

                        Case "1.3.6.1.2.1.2.2.1.14"
                            myInterface.NodeIfInErrors = tempdata

                        Case "1.3.6.1.2.1.2.2.1.15"
                            myInterface.NodeIfInUnknownProtos = tempdata

                        Case "1.3.6.1.2.1.2.2.1.16"
                            myInterface.NodeIfOutOctets = tempdata

                        Case "1.3.6.1.2.1.2.2.1.17"
                            myInterface.NodeIfOutUcastPkts = tempdata

                        Case "1.3.6.1.2.1.2.2.1.18"
                            myInterface.NodeIfOutNUcastPkts = tempdata

                        Case "1.3.6.1.2.1.2.2.1.19"
                            myInterface.NodeIfOutDiscards = tempdata

                        Case "1.3.6.1.2.1.2.2.1.20"
                            myInterface.NodeIfOutErrors = tempdata

                        Case "1.3.6.1.2.1.2.2.1.21"
                            myInterface.NodeIfOutQlen = tempdata

                        Case "1.3.6.1.2.1.2.2.1.22"
                            myInterface.NodeIfSpecific = tempdata

                        Case "1.3.6.1.2.1.31.1.1.1.6"
                            myInterface.NodeIfHCInOctets = tempdata

                        Case "1.3.6.1.2.1.31.1.1.1.7"
                            myInterface.NodeIfHCInUcastPkts = tempdata

                        Case "1.3.6.1.2.1.31.1.1.1.8"
                            myInterface.NodeIfHCInNUcastPkts = tempdata

                        Case "1.3.6.1.2.1.31.1.1.1.9"
                            ' Broadcast packets (.9) are added onto the multicast value stored by
                            ' .8, so NodeIfHCInNUcastPkts holds their sum.
                            myInterface.NodeIfHCInNUcastPkts = myInterface.NodeIfHCInNUcastPkts + tempdata

                        Case "1.3.6.1.2.1.31.1.1.1.10"
                            myInterface.NodeIfHCOutOctets = tempdata

                        Case "1.3.6.1.2.1.31.1.1.1.11"
                            myInterface.NodeIfHCOutUcastPkts = tempdata

                        Case "1.3.6.1.2.1.31.1.1.1.12"
                            myInterface.NodeIfHCOutNUcastPkts = tempdata

                        Case "1.3.6.1.2.1.31.1.1.1.13"
                            ' Out-direction twin of the in-direction sum above: .13 is added onto
                            ' the .12 value to form NodeIfHCOutNUcastPkts.
                            myInterface.NodeIfHCOutNUcastPkts = myInterface.NodeIfHCOutNUcastPkts + tempdata

                    End Select

                    tempdata = Nothing
                Next

                ' When ifSpeed exceeds 100, the speed is re-read from the high-speed column, which
                ' reports megabits per second.
                If myInterface.NodeSpeed > 100 Then
                    Dim infoData As SNMP_Data = getSNMP_IfHighSpeedNetworkAgent(NetworkAgentID, ipaddress, Cred, Ifinterface)
                    If Not IsNothing(infoData) Then
                        ' A high-speed reading of 100 or more replaces NodeSpeed in bits per
                        ' second; a reading of 10000 becomes 10,000,000,000. Smaller readings keep
                        ' the ifSpeed value.
                        If Not CType(infoData.Value, Long) < 100 Then
                            myInterface.NodeSpeed = CType(infoData.Value, Long) * 1000000
                        End If
                    End If
                End If
                Return myInterface
            Catch ex As Exception

            Finally

            End Try
            ' Reached only when the inner Catch swallowed an exception, so the caller gets Nothing
            ' instead of a partly filled object.
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the high-speed value for one interface and always returns an SNMP_Data object, never
    ''' Nothing. Status is True with the value only when the reply type is Gauge32; every other
    ''' outcome gives Status False and StatusText "FALSE".
    ''' </summary>
    Function getSNMP_IfHighSpeedNetworkAgent(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential, ByVal IfInterface As Integer) As SNMP_Data
        Dim returnData As New SNMP_Data
        Dim myData As SNMP_Data
        Try
            ' Uses the credential's own Timeout instead of the fixed 3000 used in the counter
            ' loop; a Nothing Cred throws here and ends in the False result.
            myData = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, ipaddress, "1.3.6.1.2.1.31.1.1.1.15." + CStr(IfInterface), Cred, Cred.Timeout)
            If Not IsNothing(myData) Then
                ' Any reply type other than Gauge32 is treated as a failure, so agents reporting
                ' this column under another type give Status False.
                If myData.DataType = "Gauge32" Then
                    returnData.Status = True
                    returnData.StatusText = myData.Value.ToString
                    returnData.Value = myData.Value
                    Return returnData
                Else
                    returnData.Status = False
                    returnData.StatusText = "FALSE"
                    Return returnData
                End If
            Else
                returnData.Status = False
                returnData.StatusText = "FALSE"
                Return returnData
            End If
        Catch ex As Exception
            returnData.Status = False
            returnData.StatusText = "FALSE"
            Return returnData
        Finally
            myData = Nothing
        End Try
    End Function
End Module
