' Discovers storage devices on a host over SNMP and turns each one into a storage monitor
' configuration. The public function asks the network agent service for a get-next array starting
' at three table columns. It keeps only rows under the .2 column and uses getStorageID_QNAP to cut
' the row index out of each OID for the monitor's OID field, with the row value as its
' description. Nothing is returned when the service gives no data or any step throws.
Imports PelbeVel
Module NetworkAgent_DiscoverHostRessourcesQNAP
    Public Function NetworkAgent_DiscoverHostResoucesQNAP(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        Dim returnValue As ArrayList
        Dim m As SNMPMonitorConfiguration
        Dim ListSNMPOIDs As List(Of SNMP_Data_Value)
        Dim OIDData As SNMP_Data_Value
        Dim TempListOfSNMPData As List(Of SNMP_Walk_Data)
        Try
            returnValue = New ArrayList
            ListSNMPOIDs = New List(Of SNMP_Data_Value) 'Liste aller notwendigen OID zum Discovern, in Abhängkeit welche OID Werte eingegeben wurden
            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.2", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)
            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.4", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)
            OIDData = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.5", SNMP_DataType.OctetStr, Nothing)
            ListSNMPOIDs.Add(OIDData)
            ' The service call receives the agent ID, target address, requested columns,
            ' credentials and a 10000 timeout. A Nothing result is passed on as Nothing, not as an
            ' empty list.
            TempListOfSNMPData = NetworkAgentService.NetworkAgent_SNMPgetnextArray(NetworkAgentID, IPAddress, ListSNMPOIDs, Cred, 10000)
            If IsNothing(TempListOfSNMPData) = False Then
                For Each SNMPData As SNMP_Walk_Data In TempListOfSNMPData
                    ' The trailing dot limits matches to rows of this column:
                    ' 1.3.6.1.4.1.24681.1.2.17.1.2.7 matches, but 1.3.6.1.4.1.24681.1.2.17.1.20.7
                    ' does not.
                    If SNMPData.OID.StartsWith("1.3.6.1.4.1.24681.1.2.17.1.2.") Then
                        'Data 1 is Storage Device name                       
                        m = New SNMPMonitorConfiguration()
                        m.MonAgentType = MonitorAgentType.NetworkAgent
                        m.MonType = MonitorType.HWStorage
                        m.OID = getStorageID_QNAP(SNMPData.OID.ToString)
                        m.Description = SNMPData.Value.ToString
                        m.Active = True
                        returnValue.Add(m)
                    End If
                Next
                Return returnValue
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            ' These assignments run after the Return value has been taken, so the caller still
            ' gets the filled list.
            returnValue = Nothing
            m = Nothing
            ListSNMPOIDs = Nothing
            OIDData = Nothing
            TempListOfSNMPData = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Strips the column prefix and the dot after it to leave the row index. For example,
    ''' 1.3.6.1.4.1.24681.1.2.17.1.2.5 becomes .5 after Replace and 5 after Right. Any exception,
    ''' such as Right getting a negative length when nothing is left, yields an empty string.
    ''' </summary>
    Private Function getStorageID_QNAP(ByVal Oid As String) As String
        Try
            Dim DeviceOID, oidstring As String
            DeviceOID = Replace(Oid, "1.3.6.1.4.1.24681.1.2.17.1.2", "")
            oidstring = Right(DeviceOID, DeviceOID.Length - 1)
            Return oidstring
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
