''' <summary>
''' Reads four single numeric values from a device through a network agent, each from its own fixed
''' OID. Every function follows the same steps. It rejects an empty agent id, checks with
''' NetworkAgentService that the agent exists, and issues one SNMP get with a fixed 3000 timeout
''' instead of the credential's timeout. It then converts the value only if the get succeeded and
''' the value is numeric. Every failure path returns 0, so a failed read and a true reading of 0
''' look the same to the caller.
''' </summary>
Module NetworkAgent_HP_Procurve

    ''' <summary>
    ''' Returns 0 for an empty id, an unknown agent, a Nothing reply, a failed status or a
    ''' non-numeric value. The last two return 0 explicitly; the others fall off the end, which
    ''' gives the Integer default of 0.
    ''' </summary>
    Public Function NetworkAgent_getHPProcurveCPU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Integer
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then
                Return 0
            End If

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                Dim Snmp_Val As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.11.2.14.11.5.1.9.6.1.0", Cred, 3000)
                If Not IsNothing(Snmp_Val) Then
                    If Snmp_Val.Status = True Then
                        If IsNumeric(Snmp_Val.Value) = True Then
                            ' CInt rounds fractional text to the nearest even integer, so "12.5"
                            ' gives 12. A value outside Integer range throws, and the empty Catch
                            ' turns that into 0.
                            Return CInt(Snmp_Val.Value)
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
    ''' Follows the same steps as the CPU read, but returns Int64 and converts with CLng, so values
    ''' beyond Integer range are kept.
    ''' </summary>
    Public Function NetworkAgent_getHPProcurveMemTotal(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Int64
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then
                Return 0
            End If

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' This OID and the two in the following functions differ only in the arc before
                ' the final 1.
                Dim Snmp_Val As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.5.1", Cred, 3000)
                If Not IsNothing(Snmp_Val) Then
                    If Snmp_Val.Status = True Then
                        If IsNumeric(Snmp_Val.Value) = True Then
                            Return CLng(Snmp_Val.Value)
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
    ''' Uses the same flow as the total, with the next column arc. Failures again come back as 0.
    ''' </summary>
    Public Function NetworkAgent_getHPProcurveMemFree(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Int64
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then
                Return 0
            End If

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                Dim Snmp_Val As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.6.1", Cred, 3000)
                If Not IsNothing(Snmp_Val) Then
                    If Snmp_Val.Status = True Then
                        If IsNumeric(Snmp_Val.Value) = True Then
                            Return CLng(Snmp_Val.Value)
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
    ''' Uses the same flow with the following column arc. Used memory is read directly from the
    ''' device, not computed as total minus free.
    ''' </summary>
    Public Function NetworkAgent_getHPProcurveMemUsed(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Int64
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then
                Return 0
            End If

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                Dim Snmp_Val As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.7.1", Cred, 3000)
                If Not IsNothing(Snmp_Val) Then
                    If Snmp_Val.Status = True Then
                        If IsNumeric(Snmp_Val.Value) = True Then
                            ' CLng accepts any numeric text within Int64 range. Anything that
                            ' fails conversion is caught and returns 0.
                            Return CLng(Snmp_Val.Value)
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

End Module
