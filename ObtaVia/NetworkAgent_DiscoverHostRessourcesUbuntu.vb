' Discovers disk entries on a host over SNMP and returns them as storage monitor configurations.
' The public function requests six columns of one table from the network agent service in a single
' get-next array and builds one configuration per index-column row. It hands each mount-point row
' to StorageMonArrayAddDescription, which copies the row's value into the configuration whose OID
' holds the same index. Nothing is returned when the service gives no data or an exception occurs.
Imports PelbeVel

Module NetworkAgent_DiscoverHostRessourcesUbuntu

    Public Function NetworkAgent_DiscoverHostResoucesUbuntuDisk(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        Dim returnValue As ArrayList
        Dim ListSNMPOIDs As List(Of SNMP_Data_Value)
        Dim OIDData As SNMP_Data_Value
        Dim TempListOfSNMPData As List(Of SNMP_Walk_Data)
        Try
            returnValue = New ArrayList
            ListSNMPOIDs = New List(Of SNMP_Data_Value) 'Liste aller notwendigen OID zum Discovern, in Abhängkeit welche OID Werte eingegeben wurden

            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.1", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)
            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.2", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)
            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.3", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)
            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.6", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)
            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.7", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)
            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.2021.9.1.8", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)

            ' A Nothing result from the service is passed on as Nothing, while an empty list
            ' yields an empty ArrayList.
            TempListOfSNMPData = NetworkAgentService.NetworkAgent_SNMPgetnextArray(NetworkAgentID, IPAddress, ListSNMPOIDs, Cred, 5000)
            If IsNothing(TempListOfSNMPData) = False Then
                'Array is not empty and we can cycle now through the Walk Data
                Dim StorageMonConfigArray As New ArrayList
                For Each SNMPData As SNMP_Walk_Data In TempListOfSNMPData
                    ''-- Get the first values with the OID
                    Select Case True
                        Case SNMPData.OID.StartsWith("1.3.6.1.4.1.2021.9.1.1")
                            'OID is Storage Index
                            Dim SplitOID() As String = Split(SNMPData.OID, ".")
                            Dim StorageIndex As Long = CLng(SplitOID(SplitOID.Length - 1))
                            Dim m As SNMPMonitorConfiguration = New SNMPMonitorConfiguration()
                            m.MonAgentType = MonitorAgentType.NetworkAgent
                            m.MonType = MonitorType.HWStorage
                            ' The index is stored as the monitor's OID, and
                            ' StorageMonArrayAddDescription converts it back with CLng to match
                            ' mount-point rows.
                            m.OID = StorageIndex
                            m.Active = True
                            StorageMonConfigArray.Add(m)
                        Case SNMPData.OID.StartsWith("1.3.6.1.4.1.2021.9.1.2")
                            'OID is Storage / Mount Point
                            StorageMonConfigArray = StorageMonArrayAddDescription(StorageMonConfigArray, SNMPData.OID, SNMPData.Value.ToString)
                    End Select
                Next
                Return StorageMonConfigArray
            Else
                'Snmpvalue is nothing
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            returnValue = Nothing
            ListSNMPOIDs = Nothing
            OIDData = Nothing
            TempListOfSNMPData = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Takes the index from the last part of the mount-point OID, after dropping a leading dot, and
    ''' sets Description on every configuration whose OID converts to the same number. For example,
    ''' 1.3.6.1.4.1.2021.9.1.2.3 with value /home labels the entry with OID 3. Rows with no matching
    ''' entry change nothing, and the same list is returned.
    ''' </summary>
    Private Function StorageMonArrayAddDescription(ByVal StorageMonArray As ArrayList, ByVal OID As String, ByVal Description As String) As ArrayList
        Try
            If OID.StartsWith(".") Then
                OID = OID.Remove(0, 1)
            End If
            Dim SplitOID() As String = Split(OID, ".")
            Dim StorageIndex As Long = CLng(SplitOID(SplitOID.Length - 1))
            For Each sdata As SNMPMonitorConfiguration In StorageMonArray
                If StorageIndex = CLng(sdata.OID) Then
                    sdata.Description = Description
                End If
            Next
            Return StorageMonArray
        Catch ex As Exception
        End Try
    End Function

End Module
