' Thin wrappers that each send one SNMP get through a network agent with a fixed timeout of 3000:
' one for a fixed uptime OID, and one for any OID whose value is read as a tick count.
Imports PelbeVel
Module NetworkAgent_SNMP_Generel

    Public Function get_SNMPUptimeByNetworkAgent(ByVal NetworkAgentID As String, ByVal Device As String, ByVal Cred As DeviceCredential) As SNMP_Data
        Dim SNMP_RES As SNMP_Data

        Try
            SNMP_RES = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, Device, "1.3.6.1.2.1.1.3.0", Cred, 3000)

        Catch ex As Exception
            ' An exception gives Nothing, the same result as a missing reply.
            Return Nothing
        End Try
        Return SNMP_RES
    End Function


    Public Function get_SNMPTimeTickByNetworkAgent(ByVal NetworkAgentID As String, ByVal Device As String, ByVal Cred As DeviceCredential, ByVal OID As String) As Long
        Dim result As Long


        Try
            Dim SNMP_RES = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, Device, OID, Cred, 3000)

            If Not IsNothing(SNMP_RES) Then
                If SNMP_RES.Status = True Then

                    ' Only a reply typed "TimeTicks" sets result. Any other type, or a Nothing
                    ' reply, returns 0.
                    If SNMP_RES.DataType = "TimeTicks" Then
                        result = SNMP_RES.Value
                    End If
                Else
                    Return 0
                End If
            End If
        Catch ex As Exception
            Return 0
        End Try
        Return result
    End Function


End Module
