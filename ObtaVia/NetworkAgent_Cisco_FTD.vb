''' <summary>
''' Network Agent - Cisco FTD Module
''' </summary>
Module NetworkAgent_Cisco_FTD


#Region "Cisco FTD"
    ''' <summary>
    ''' Get the Cisco FTD CPU
    ''' </summary>
    Public Function NetworkAgent_getSNMPCiscoFTD_CPU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        ' Every failure yields 0. An empty agent ID returns 0 directly. An unknown agent, a
        ' Nothing reply or a swallowed exception falls out of the Try to End Function, where a
        ' Long function returns its default of 0. A real reading of 0 therefore looks the same as
        ' a failure.
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return 0

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' The timeout is fixed at 3000 here and Cred.Timeout is not used, unlike the
                ' average and raw variants below.
                Dim MySNMPReturn As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.109.1.1.1.1.8.1", Cred, 3000)

                If MySNMPReturn IsNot Nothing Then
                    If MySNMPReturn.Status = True Then
                        ' A non-numeric value or a Status of False gives 0 instead of throwing.
                        ' CLng rounds a fractional reading to the nearest whole number with halves
                        ' to even, so "12.5" becomes 12 and "13.5" becomes 14.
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
    Public Function NetworkAgent_getSNMPCiscoFTD_CPU_AVG(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As PelbeVel.SNMP_Data
        ' This object is created up front so the Catch block always has an instance to fill with
        ' the exception message.
        Dim MyreturnSNMPData As New PelbeVel.SNMP_Data
        Dim MySNMPWalkReturn As List(Of PelbeVel.SNMP_Walk_Data)

        Try
            ' An empty ID returns Nothing. The unknown-agent check used by the Long getters is not
            ' made here, so the walk is sent for any non-empty ID.
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return Nothing
            If String.IsNullOrEmpty(NetworkAgentID) = False Then

                ' The walk takes its timeout from Cred.Timeout, so a Nothing Cred throws here and
                ' ends in the Catch block with Status False and DataLoss 100.
                MySNMPWalkReturn = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.109.1.1.1.1.8", Cred, Cred.Timeout, PelbeVel.SNMPWalkMethod.BulkWalk)

                ' A Nothing or empty walk skips the whole block, and the function ends with no
                ' Return, so the caller gets Nothing rather than a failed status.
                If MySNMPWalkReturn IsNot Nothing AndAlso MySNMPWalkReturn.Count > 0 Then
                    Dim AverageCPUUsage As Double

                    Dim TotalCPUUsage As Double
                    For Each SnmpItem As PelbeVel.SNMP_Walk_Data In MySNMPWalkReturn
                        ' CDbl throws on any row whose value is not numeric. That discards the
                        ' whole average and sends control to the Catch block.
                        TotalCPUUsage += CDbl(SnmpItem.Value)
                    Next

                    ' Example: rows 10, 20 and 30 give 60 / 3 = 20. An empty walk does not
                    ' reach this line, so the count here is never 0.
                    AverageCPUUsage = CDbl(TotalCPUUsage / MySNMPWalkReturn.Count)

                    ' OID is set to a fixed label rather than the walked OID, and Value carries
                    ' the mean as a Double.
                    MyreturnSNMPData.Status = True
                    MyreturnSNMPData.StatusText = "Ok"
                    MyreturnSNMPData.OID = "CPUMONITOR"
                    MyreturnSNMPData.DataLoss = 0
                    MyreturnSNMPData.MonitorStatus = True
                    MyreturnSNMPData.Value = AverageCPUUsage
                    Return MyreturnSNMPData
                End If
            End If
        Catch ex As Exception
            MyreturnSNMPData.Status = False
            MyreturnSNMPData.StatusText = ex.Message.ToString
            MyreturnSNMPData.DataLoss = 100
            MyreturnSNMPData.MonitorStatus = False
            Return MyreturnSNMPData
        Finally
            ' Return has already captured the object reference before Finally runs, so clearing
            ' these locals does not change what the caller receives.
            MySNMPWalkReturn = Nothing
            MyreturnSNMPData = Nothing
        End Try
    End Function
    Public Function NetworkAgent_getSNMPCiscoFTD_CPU_RAW(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal OID As String) As PelbeVel.SNMP_Data
        Dim MyreturnSNMPData As New PelbeVel.SNMP_Data
        Dim MySNMPWalkReturn As List(Of PelbeVel.SNMP_Walk_Data)


        Try
            ' Only the agent ID is checked. The agent-existence check is skipped, and the caller's
            ' OID is passed through unchanged.
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return Nothing
            If String.IsNullOrEmpty(NetworkAgentID) = False Then

                MyreturnSNMPData = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, OID, Cred, Cred.Timeout)
                ' A reply from NetworkAgent_SNMPGet is returned as is, whatever its Status. Only a
                ' Nothing reply is turned into a failure object with DataLoss 100.
                If MyreturnSNMPData IsNot Nothing Then
                    Return MyreturnSNMPData
                Else
                    MyreturnSNMPData = New PelbeVel.SNMP_Data
                    MyreturnSNMPData.Status = False
                    MyreturnSNMPData.StatusText = "No Value returned"
                    MyreturnSNMPData.DataLoss = 100
                    MyreturnSNMPData.MonitorStatus = False
                    Return MyreturnSNMPData
                End If
            End If
        Catch ex As Exception
            ' If NetworkAgent_SNMPGet throws, MyreturnSNMPData is still the object created at
            ' declaration, so these fields are set on that fresh instance.
            MyreturnSNMPData.Status = False
            MyreturnSNMPData.StatusText = ex.Message.ToString
            MyreturnSNMPData.DataLoss = 100
            MyreturnSNMPData.MonitorStatus = False
            Return MyreturnSNMPData
        Finally
            MySNMPWalkReturn = Nothing
            MyreturnSNMPData = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Get the Cisco FTD Total Memory
    ''' </summary>
    Public Function NetworkAgent_getSNMPCiscoFTD_TotalMem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        ' This follows the same flow as the CPU getter: an unknown agent, a Nothing reply or an
        ' exception all end as 0.
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return 0

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' The value is returned as the device reports it, with no unit scaling.
                ' NetworkAgent_getSNMPKempMemory reads this same OID and multiplies it by 1024.
                Dim MySNMPReturn As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.4.5.0", Cred, 3000)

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
    ''' Get the Cisco FTD Free Memory
    ''' </summary>
    Public Function NetworkAgent_getSNMPCiscoFTD_FreeMem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return 0

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' This differs from the total-memory getter only in the last-but-one OID
                ' component, 6 instead of 5. Since either call returns 0 on failure, a caller
                ' combining the two cannot tell a failed read from a zero reading.
                Dim MySNMPReturn As PelbeVel.SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.4.6.0", Cred, 3000)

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
