' Queries a Netscaler device through a network agent for processor and memory readings. Both
' functions hand the agent ID, the device address and the credential to NetworkAgentService, which
' carries out the SNMP requests. The processor query returns the agent's reply as it comes. The
' memory query gathers two readings and turns them into a list of byte counts. Each function first
' replaces a zero Cred.Timeout with its own default and uses that value for the request.
Imports PelbeVel


Module NetworkAgent_Netscaler


    Public Function NetworkAgent_getSNNPNetscaler_CPU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As SNMP_Data
        Try
            ' A Timeout of 0 counts as unset and becomes 10000, and that value is what the agent
            ' receives below.
            If Cred.Timeout = 0 Then
                Cred.Timeout = 10000
            End If

            If String.IsNullOrEmpty(NetworkAgentID) Then
                Dim SNMP_Data As New SNMP_Data
                SNMP_Data.Status = False
                SNMP_Data.StatusText = "Failed to get Netscaler CPU Utilization : No NetworkAgentID"
                Return SNMP_Data
            End If


            ' The agent must be known to NetworkAgentService before any request is sent; otherwise
            ' the no-access status comes back without a query.
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                Dim SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.5951.4.1.1.41.1.0", Cred, Cred.Timeout)
                ' A non-Nothing reply is returned unchanged, whatever its own Status, so callers
                ' must still check Status before reading Value.
                If Not IsNothing(SNMP_Data) Then
                    Return SNMP_Data
                Else
                    Dim SNMP_RES As New SNMP_Data
                    SNMP_RES.Status = False
                    SNMP_RES.StatusText = "Failed to get Netscaler CPU Utilization"
                    Return SNMP_RES
                End If
            Else
                Dim SNMP_RES As New SNMP_Data
                SNMP_RES.Status = False
                SNMP_RES.StatusText = "Failed to get Netscaler CPU Utilization : No Access to Network Agent"
                Return SNMP_RES
            End If
        Catch ex As Exception
            Dim SNMP_RES As New SNMP_Data
            SNMP_RES.Status = False
            SNMP_RES.StatusText = "Failed to get Netscaler CPU Utilization : " & ex.Message.ToString()
            Return SNMP_RES
        Finally

        End Try
    End Function


    Public Function NetworkAgent_getSNMPNetscalerMemory(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As SNMP_Data
        Dim snmp_value_list As New List(Of SNMP_Data_Value)
        Dim SNMPResult As New SNMP_Data
        Dim result_list As New ArrayList

        Try
            ' Here an unset Timeout becomes 5000 instead. An empty agent ID exits with nothing
            ' assigned, so the caller receives Nothing rather than a failed SNMP_Data.
            If Cred.Timeout = 0 Then Cred.Timeout = 5000
            If String.IsNullOrEmpty(NetworkAgentID) Then Exit Function

            Dim snmp_value0 As New SNMP_Data_Value("1.3.6.1.4.1.5951.4.1.1.41.4.0", SNMP_DataType.OctetString, Nothing)
            snmp_value_list.Add(snmp_value0)

            Dim snmp_value1 As New SNMP_Data_Value("1.3.6.1.4.1.5951.4.1.1.41.2.0", SNMP_DataType.OctetString, Nothing)
            snmp_value_list.Add(snmp_value1)

            Dim SNMP_DATA_RES = NetworkAgentService.NetworkAgent_SNMPgetArray(NetworkAgentID, IPAddress, snmp_value_list, Cred, Cred.Timeout)

            ' If the agent returns Nothing, control falls past this block and the function again
            ' returns Nothing.
            If Not IsNothing(SNMP_DATA_RES) Then
                Dim Total As Long
                Dim UsagePercent As Integer
                Dim UsageAsValue As Long
                Dim FreeValue As Long

                For Each SNMPRes As SNMP_Walk_Data In SNMP_DATA_RES
                    Dim OID = SNMPRes.OID

                    Select Case OID

                        Case "1.3.6.1.4.1.5951.4.1.1.41.4.0"
                            'TOTAL MtomW AllocTotal
                            Total = CInt(SNMPRes.Value.ToString())
                            'Convert Mb to Bytes
                            Total = Total * 1000000
                        Case "1.3.6.1.4.1.5951.4.1.1.41.2.0"
                            'Percent
                            UsagePercent = CInt(SNMPRes.Value.ToString())

                    End Select
                Next

                'Utilisation
                Dim OnePercent As Long = CLng(Total / 100)
                ' Example: a total reading of 2048 gives Total 2,048,000,000 and OnePercent
                ' 20,480,000, so at 37 percent the used figure is 757,760,000 and free is
                ' 1,290,240,000. A missing total reply leaves Total at 0, which makes all three
                ' figures 0.
                UsageAsValue = OnePercent * UsagePercent
                FreeValue = Total - UsageAsValue


                ' The list holds Longs in the order total, used, free.
                result_list.Add(Total)
                result_list.Add(UsageAsValue)
                result_list.Add(FreeValue)

                SNMPResult.OID = "MEMORYMONITOR"
                SNMPResult.Value = result_list
                SNMPResult.StatusText = "OK"
                SNMPResult.Status = True

                Return SNMPResult

            End If

        Catch ex As Exception
            SNMPResult.Status = False
            SNMPResult.StatusText = "Failed to get Netscaler Memory : " & ex.Message.ToString()
            Return SNMPResult
        Finally
            ' Clearing these locals does not change what the caller gets, because Return has
            ' already taken the reference to SNMPResult.
            snmp_value_list = Nothing
            SNMPResult = Nothing
            result_list = Nothing
        End Try
    End Function

End Module
