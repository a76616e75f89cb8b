' Reads processor load, memory and storage figures from a Synology device through a network agent.
' The processor function sends one SNMP get and returns its value as a Long, 0 on any failure. The
' memory and storage functions refuse SNMP versions other than 2 and 3 and request two OIDs in one
' NetworkAgentService call. They match the replies by OID and return an SNMP_Data whose Value is a
' three-item ArrayList. The storage function queries the same OID columns as the QNAP storage
' query and converts the strings with QNAP_StorageValue from the QNAP module.
Imports PelbeVel


Module NetworkAgent_Synology

    Public Function NetworkAgent_getSNMPSynologyCPU5Min(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Long
        Dim result As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then
                result = 0
                Return result
            End If
            Dim _exist = NetworkAgentService.NetworkAgentExist(NetworkAgentID)

            If _exist Then
                ' The timeout is fixed at 3000, and Cred.Timeout is not read. If the agent is
                ' unknown or the reply is Nothing, result keeps its default and 0 is returned.
                Dim SNMP_RES = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.10.1.5.2", Cred, 3000)

                If Not IsNothing(SNMP_RES) Then
                    If SNMP_RES.Status = True Then
                        ' Value is converted to Long implicitly. A value that cannot be converted
                        ' raises an exception, which the empty Catch turns into a return of 0.
                        result = SNMP_RES.Value
                    Else
                        result = 0
                        Return result
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function


    ''' <summary>
    ''' Returns total, used and free in that order, as the direct query does. Unlike the storage
    ''' lists, the figures are stored as strings, not Longs. No unit scaling is applied to the raw
    ''' readings.
    ''' </summary>
    Public Function NetworkAgent_getSNMPSynologyMemoryUsed(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential) As SNMP_Data
        Dim SNMP_RES As New SNMP_Data

        Try
            ' Any ProtocolVersion other than 2 or 3 is refused before a query is sent.
            If Cred.ProtocolVersion <> 2 AndAlso Cred.ProtocolVersion <> 3 Then
                SNMP_RES.OID = "Synology Memory Used"
                SNMP_RES.StatusText = "Synology Memory Used : SNMP Version 2 or 3 Should be used instead of SNMP Version 1"
                SNMP_RES.Status = False
                Return SNMP_RES
            End If
            Dim SNMP_Data_Value_List As New List(Of SNMP_Data_Value)
            Dim SNMP_Data_Value As SNMP_Data_Value

            'synologyMemoryReal Total
            SNMP_Data_Value = New SNMP_Data_Value("1.3.6.1.4.1.2021.4.5.0", SNMP_DataType.Integer, Nothing)
            SNMP_Data_Value_List.Add(SNMP_Data_Value)

            'synologyMemoryReal Used
            SNMP_Data_Value = New SNMP_Data_Value("1.3.6.1.4.1.2021.4.6.0", SNMP_DataType.Integer, Nothing)
            SNMP_Data_Value_List.Add(SNMP_Data_Value)

            ' Retries goes into the argument the other queries use for a timeout.
            Dim Retries = 10000
            Dim SNMP_DATA_RES = NetworkAgentService.NetworkAgent_SNMPgetArray(NetworkAgentID, ipaddress, SNMP_Data_Value_List, Cred, Retries)


            If Not IsNothing(SNMP_DATA_RES) Then
                ' Exactly two replies are required. Any other count, including an empty list, is
                ' reported as "No data" with Status False.
                If SNMP_DATA_RES.Count = 2 Then
                    Dim RealTotal As Long
                    Dim RealAvailable As Long

                    Dim result_list As New ArrayList

                    ' Replies are matched by OID, so their order in the list does not matter.
                    For Each SNMPRes As SNMP_Walk_Data In SNMP_DATA_RES
                        Dim OID = SNMPRes.OID

                        Select Case OID

                            Case "1.3.6.1.4.1.2021.4.5.0"
                                'synologyMemoryReal TOTAL 
                                RealTotal = SNMPRes.Value
                            Case "1.3.6.1.4.1.2021.4.6.0"
                                'synologyMemoryReal Usage 
                                RealAvailable = SNMPRes.Value
                        End Select
                    Next

                    ' The second OID is memAvailReal (UCD-SNMP-MIB), the memory not in use, so
                    ' total minus it is the memory in use. Example: total 8,000,000 and 5,000,000
                    ' available give 3,000,000 used, listed before the 5,000,000 free. A reply
                    ' whose OID matches neither case leaves its figure at 0.
                    Dim RealInUse As Long = RealTotal - RealAvailable

                    result_list.Add(RealTotal.ToString)
                    result_list.Add(RealInUse.ToString)
                    result_list.Add(RealAvailable.ToString)

                    SNMP_RES.OID = "Synology Memeory Used"
                    SNMP_RES.Value = result_list
                    SNMP_RES.StatusText = "OK"
                    SNMP_RES.Status = True
                    Return SNMP_RES
                Else
                    SNMP_RES.OID = "Synology Memeory Used"
                    SNMP_RES.Status = False
                    SNMP_RES.StatusText = "No data"
                    Return SNMP_RES
                End If
            Else
                SNMP_RES.OID = "Synology Memeory Used"
                SNMP_RES.StatusText = "No data"
                SNMP_RES.Status = False
                Return SNMP_RES
            End If
        Catch ex As Exception
            ' An exception, such as a Value that cannot become a Long, ends with Status False and
            ' the exception message appended.
            SNMP_RES.OID = "Synology Memeory Used"
            SNMP_RES.StatusText = "Error in NetworkAgent_getSynologyMemoryUsed " & ex.Message
            SNMP_RES.Status = False
            Return SNMP_RES
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Sends the same request as NetworkAgent_getQNAPHostRessourcesStorageUsed and builds the same
    ''' list; only the status text of an exception differs.
    ''' </summary>
    Public Function NetworkAgent_getSynologyDeviceRessourcesStorageUsed(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential, ByVal StorageIndexStr As String) As SNMP_Data
        Dim SNMP_RES As New SNMP_Data
        Dim snmp_alloctotalunit As Long
        Dim snmp_usedunit As Long

        Try
            ' Any ProtocolVersion other than 2 or 3 is refused, with a status text that names QNAP.
            If Cred.ProtocolVersion <> 2 AndAlso Cred.ProtocolVersion <> 3 Then
                SNMP_RES.OID = StorageIndexStr
                SNMP_RES.StatusText = "QNAP Storage : SNMP Version 2 or 3 Should be used instead of SNMP Version 1"
                SNMP_RES.Status = False
                Return SNMP_RES
            End If
            Dim SNMP_Data_Value_List As New List(Of SNMP_Data_Value)
            Dim SNMP_Data_Value As SNMP_Data_Value

            'QNAP Storage AllocTotalUnit
            SNMP_Data_Value = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.4." & StorageIndexStr, SNMP_DataType.OctetString, Nothing)
            SNMP_Data_Value_List.Add(SNMP_Data_Value)

            'QNAP Storage UsedUnit
            SNMP_Data_Value = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.5." & StorageIndexStr, SNMP_DataType.OctetString, Nothing)
            SNMP_Data_Value_List.Add(SNMP_Data_Value)

            Dim Retries = 10000
            Dim SNMP_DATA_RES = NetworkAgentService.NetworkAgent_SNMPgetArray(NetworkAgentID, ipaddress, SNMP_Data_Value_List, Cred, Retries)


            ' Only a Nothing reply counts as no data. A reply that lacks one of the OIDs still
            ' gives Status True, with 0 in that place.
            If Not IsNothing(SNMP_DATA_RES) Then

                Dim result_list As New ArrayList

                For Each SNMPRes As SNMP_Walk_Data In SNMP_DATA_RES
                    Dim OID = SNMPRes.OID

                    Select Case OID

                        Case "1.3.6.1.4.1.24681.1.2.17.1.4." & StorageIndexStr
                            'TOTAL QNAP 
                            snmp_alloctotalunit = QNAP_StorageValue(SNMPRes.Value.ToString)

                        Case "1.3.6.1.4.1.24681.1.2.17.1.5." & StorageIndexStr
                            'Utilise QNAP 
                            snmp_usedunit = QNAP_StorageValue(SNMPRes.Value.ToString)

                    End Select
                Next

                ' The list holds Longs in the order total, free, used. For example, 4 TB total and
                ' 1 TB used give 4,398,046,511,104, then 3,298,534,883,328, then
                ' 1,099,511,627,776.
                result_list.Add(snmp_alloctotalunit)
                result_list.Add(snmp_alloctotalunit - snmp_usedunit)
                result_list.Add(snmp_usedunit)

                SNMP_RES.OID = StorageIndexStr
                SNMP_RES.Value = result_list
                SNMP_RES.StatusText = "OK"
                SNMP_RES.Status = True
                Return SNMP_RES
            Else
                SNMP_RES.OID = StorageIndexStr
                SNMP_RES.StatusText = "No data"
                SNMP_RES.Status = False
                Return SNMP_RES
            End If
        Catch ex As Exception
            SNMP_RES.OID = StorageIndexStr
            SNMP_RES.StatusText = "Error in NetworkAgent_getSynologyDeviceRessourcesStorageUsed " & ex.Message
            SNMP_RES.Status = False
            Return SNMP_RES
        Finally

        End Try
    End Function

End Module
