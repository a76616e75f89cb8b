''' <summary>
''' Reads single CPU and memory counters from Cisco devices by asking a registered network agent to
''' run one SNMP GET against IPAddress. Every function follows the same path. It rejects an empty
''' agent ID, confirms the agent through NetworkAgentService.NetworkAgentExist, calls
''' NetworkAgent_SNMPGet for one fixed OID, and converts the reply's Value to Long. Every failure
''' yields 0, the same value as a genuine zero reading: an empty ID, an unknown agent, a missing
''' reply, Status False, a non-numeric value or an exception. The "Old" functions and the others
''' query different OID trees. Nothing here chooses between them, and no state is shared between
''' calls.
''' </summary>
Module NetworkAgent_Cisco_Generel
#Region "Memory"
    ''' <summary>
    ''' Get Cisco Old CPU Used if Cisco 2002
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns>Value in % </returns>
    Public Function NetworkAgent_getSNMPCiscoOldCPU5Min(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            ' An empty or Nothing agent ID stops here before any lookup, with the same 0 that
            ' every other failure path produces.
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As PelbeVel.SNMP_Data = Nothing

                ' This GET uses a fixed 3000 ms timeout and ignores Cred.Timeout, unlike the other
                ' functions in this module; the trailing .0 selects the scalar instance of the
                ' object.
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.2.1.58.0", Cred, 3000)

                ' When the agent returns Nothing, no branch returns, so execution reaches End
                ' Function and the Long default of 0 comes back.
                If Not IsNothing(SNMPReply) Then
                    ' Status False means the agent reported a failed GET; it is mapped to 0 just
                    ' like a missing reply.
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then
                            ' Value is converted implicitly to Long, so a numeric text such as
                            ' "12.5" is rounded to even, giving 12. A value beyond the Long range
                            ' raises an OverflowException that the empty Catch swallows, giving 0.
                            Return SNMPReply.Value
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
    ''' Get CPU Used Cisco 2008
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns>Value in % </returns>
    Public Function NetworkAgent_getSNMPCiscoCPU5Min(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                ' From here on, the GET passes Cred.Timeout unchanged, even when it is 0; a
                ' Nothing Cred raises an exception at that access, which the empty Catch turns
                ' into 0.
                Dim SNMPReply As PelbeVel.SNMP_Data = Nothing

                ''  2008 
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.109.1.1.1.1.5.1", Cred, Cred.Timeout)

                If Not IsNothing(SNMPReply) Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then
                            Return SNMPReply.Value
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
    ''' Get Cisco Old Total memory
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns>Value in Bytes</returns>
    Public Function NetworkAgent_getSNMPCiscoOldMemTotal(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As PelbeVel.SNMP_Data = Nothing
                'OLD 
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.3.6.6.0", Cred, Cred.Timeout)

                If Not IsNothing(SNMPReply) Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then
                            Return SNMPReply.Value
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
    ''' Get Old Cisco Free memory 
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns>Value in Bytes</returns>
    Public Function NetworkAgent_getSNMPCiscoOldMemFree(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As PelbeVel.SNMP_Data = Nothing
                ' The GET goes through the agent rather than straight to the device, which is why
                ' NetworkAgentExist is checked first; an unknown agent skips the query and the
                ' default 0 is returned.
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.2.1.8.0", Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then
                            Return SNMPReply.Value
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
    ''' Get Used memory Cisco 2008
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns></returns>
    Public Function NetworkAgent_getSNMPCiscoMemUsed(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As PelbeVel.SNMP_Data = Nothing
                ' The trailing .1 is row index 1 of a table column rather than a scalar .0
                ' instance.
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.48.1.1.1.5.1", Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then
                            Return SNMPReply.Value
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
    ''' Get Free memory Cisco 2008
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns></returns>
    Public Function NetworkAgent_getSNMPCiscoMemFree(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                Dim SNMPReply As PelbeVel.SNMP_Data = Nothing
                ' The free and used functions read the neighbouring columns .6 and .5 of the same
                ' row 1 in two separate GETs. The two readings can therefore be taken at slightly
                ' different moments.
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.48.1.1.1.6.1", Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then
                            Return SNMPReply.Value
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
