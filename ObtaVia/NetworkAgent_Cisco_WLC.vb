''' <summary>
''' Network Agent - Cisco Wireless Lan Controller Module
''' </summary>
Module NetworkAgent_Cisco_WLC


#Region "Cisco Wireless Lan Controller"
    ''' <summary>
    ''' Get the Cisco WAP CPU
    ''' </summary>
    Public Function NetworkAgent_getSNMPCiscoWLC_CPU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        ' This follows the same pattern as the Cisco FTD Long getters. An empty ID returns 0, and
        ' an unknown agent, a Nothing reply or a swallowed exception reaches End Function and
        ' yields the Long default of 0.
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return 0

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' The timeout is fixed at 3000 and Cred.Timeout is ignored. The three getters in
                ' this module differ only in the last-but-one OID component: 1, 2 and 3.
                Dim MySNMPReturn As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.14179.1.1.5.1.0", Cred, 3000)

                If MySNMPReturn IsNot Nothing Then
                    If MySNMPReturn.Status = True Then
                        ' IsNumeric guards CLng, so a text value gives 0 instead of an exception.
                        ' CLng still rounds a fractional value to the nearest whole number.
                        If IsNumeric(MySNMPReturn.Value) Then
                            Return CLng(MySNMPReturn.Value)
                        Else
                            Return 0
                        End If
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Get the Cisco WAP Total Mem
    ''' </summary>
    Public Function NetworkAgent_getSNMPCiscoWLC_TotalMem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return 0

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' The value is returned unscaled. Pairing it with the free-memory getter below
                ' needs both calls to succeed, since a failed call reports 0.
                Dim MySNMPReturn As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.14179.1.1.5.2.0", Cred, 3000)

                If MySNMPReturn IsNot Nothing Then
                    If MySNMPReturn.Status = True Then
                        If IsNumeric(MySNMPReturn.Value) Then
                            Return CLng(MySNMPReturn.Value)
                        Else
                            Return 0
                        End If
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Get the Cisco WAP Free Memory
    ''' </summary>
    Public Function NetworkAgent_getSNMPCiscoWLC_FreeMem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return 0

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' Each getter issues its own SNMP get, so total and free memory are read at
                ' different moments and need not add up exactly.
                Dim MySNMPReturn As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.14179.1.1.5.3.0", Cred, 3000)

                If MySNMPReturn IsNot Nothing Then
                    If MySNMPReturn.Status = True Then
                        If IsNumeric(MySNMPReturn.Value) Then
                            Return CLng(MySNMPReturn.Value)
                        Else
                            Return 0
                        End If
                    Else
                        Return 0
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Function

#End Region

End Module
