' Reads one health value per hardware component from a BMC over SNMP through a network agent, with
' a separate function for memory, disk, power supply, fan, temperature, voltage and CPU. Every
' function follows the same path: reject an empty agent ID, confirm the agent with
' NetworkAgentExist, default the timeout, then make one NetworkAgent_SNMPGet on a fixed
' table-column OID with the caller's index appended. A non-Nothing reply is returned untouched,
' even when its Status is False. Only a Nothing reply is turned into a failed SNMP_Data. An empty
' or unknown agent ID, or any exception, yields Nothing, so callers must check for it.
Imports PelbeVel

Module NetworkAgent_Lenovo_BMC
    ''' <summary>
    ''' Returns the memory entry's health reply. MemIndex is joined on as text, so "3" asks for
    ''' ...5.21.1.8.3, and the index is sent without any check.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWLenovo_BMC_Mem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal MemIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            If NetworkAgentExist(NetworkAgentID) Then
                ' A zero timeout is replaced by 10000 in Cred itself before the call, so the same
                ' value travels as both the credential field and the explicit timeout argument.
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.5.21.1.8." & MemIndex, Cred, Cred.Timeout)
                If IsNothing(SNMPReply) = False Then
                    Return SNMPReply
                Else
                    ' Built so the caller gets Status False with a readable reason instead of
                    ' Nothing when the agent produced no reply at all.
                    SNMPReply = New SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Lenovo BMC Memory Health"
                    Return SNMPReply
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same flow as the memory reader, reading the disk column ...12.2.1.3 for DiskIndex.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWLenovo_BMC_Disk(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal DiskIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            If NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.12.2.1.3." & DiskIndex, Cred, Cred.Timeout)
                If IsNothing(SNMPReply) = False Then
                    Return SNMPReply
                Else
                    SNMPReply = New SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Lenovo BMC Disk Health"
                    Return SNMPReply
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading the power-supply column ...11.2.1.6 for PSUIndex.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWLenovo_BMC_PSU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal PSUIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            If NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.11.2.1.6." & PSUIndex, Cred, Cred.Timeout)
                If IsNothing(SNMPReply) = False Then
                    Return SNMPReply
                Else
                    SNMPReply = New SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Lenovo BMC PSU Health"
                    Return SNMPReply
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading the fan column ...3.2.1.10 for FanIndex.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWLenovo_BMC_FAN(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal FanIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            If NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.3.2.1.10." & FanIndex, Cred, Cred.Timeout)
                If IsNothing(SNMPReply) = False Then
                    Return SNMPReply
                Else
                    SNMPReply = New SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Lenovo BMC Fan Health"
                    Return SNMPReply
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading the temperature column ...1.2.1.11 for TempIndex.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWLenovo_BMC_Temp(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal TempIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            If NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.1.2.1.11." & TempIndex, Cred, Cred.Timeout)
                If IsNothing(SNMPReply) = False Then
                    Return SNMPReply
                Else
                    SNMPReply = New SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Lenovo BMC Temperature Health"
                    Return SNMPReply
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading the voltage column ...2.2.1.11 for VoltageIndex.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWLenovo_BMC_Voltage(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal VoltageIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            If NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.2.2.1.11." & VoltageIndex, Cred, Cred.Timeout)
                If IsNothing(SNMPReply) = False Then
                    Return SNMPReply
                Else
                    SNMPReply = New SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Lenovo BMC Voltage Health"
                    Return SNMPReply
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Same flow, reading column ...5.20.1.11 for CPUIndex. It shares the ...5 branch with the
    ''' memory reader but uses a different table and column.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWLenovo_BMC_CPU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, ByVal CPUIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            If NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                Dim SNMPReply As SNMP_Data = NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.19046.11.1.1.5.20.1.11." & CPUIndex, Cred, Cred.Timeout)
                If IsNothing(SNMPReply) = False Then
                    Return SNMPReply
                Else
                    SNMPReply = New SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Lenovo BMC CPU Health"
                    Return SNMPReply
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
End Module
