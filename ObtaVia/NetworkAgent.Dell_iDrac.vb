''' <summary>
''' Queries hardware health status on Dell servers through iDRAC SNMP tables, one component row per
''' call, by way of a registered network agent. Each function appends a caller-supplied index string
''' to a fixed column prefix and puts in a default timeout when Cred.Timeout is 0. It then issues
''' one NetworkAgent_SNMPGet. The CPU function reduces the reply to a Long status code, with 0 on
''' failure. The memory, disk, PSU, temperature, fan and voltage functions return the SNMP_Data
''' reply itself, and a missing reply becomes a Status False object with a component-specific
''' StatusText. Those six return Nothing for an empty agent ID, an unknown agent or an exception, so
''' callers test for Nothing before reading Status.
''' </summary>
Module NetworkAgent_Dell_iDrac

#Region "Dell iDrac"

    ''' <summary>
    ''' Get Dell iDrac CPU Health
    ''' OID	Description
    ''' .1.3.6.1.4.1.674.10892.5.4.100.7.0	Dell iDrac Physical Memory Information Table
    ''' .1.3.6.1.4.1.674.10892.5.4.100.30.1.5	Dell iDrac Processor CPU Device Table in 1.3.6.1.4.1.674.10892.5.4.1100.30.1.5.1
    ''' .1.3.6.1.4.1.674.10892.5.4.1100.30.1	Dell iDrac Processor CPU Device Table  iDRACCpuStatusHealth in 1.3.6.1.4.1.674.10892.5.4.1100.30.1.5.1
    ''' .1.3.6.1.4.1.674.10892.5.4.1100.50.1	Dell iDrac Memory Device Table  iDRACMemoryDeviceStatusHealth in 1.3.6.1.4.1.674.10892.5.4.1100.50.1.5.1
    ''' .1.3.6.1.4.1.674.10892.5.4.1100.90.1	System Board Table  iDRACSystemBoardPresenceDetection in 1.3.6.1.4.1.674.10892.5.4.1100.90.1.5.1
    ''' .1.3.6.1.4.1.674.10892.5.4.1200.10.1.5	Power Supply Unit Table  iDRACSystemPSUCurrentOutputPower in 1.3.6.1.4.1.674.10892.5.4.1200.10.1.5.1.1
    '''
    ''' .1.3.6.1.4.1.674.10892.5.4.200.10.1	Physical Disk Table
    ''' .1.3.6.1.4.1.674.10892.5.4.600.12.1	Power Supply Unit Table
    ''' .1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1	PrimaryStatus Table  PrimaryStatus Data type : Integer OID : 1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.24.x Access : READ-ONLY
    ''' .1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.24.2    1 = UNKNOWN     2 = OK      3 = NON CRITICAL    4 = CRITICAL        0 NO VALUE             
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns>       UNKNOWN(1),        OK(2),        NonCritical(3),        Critical(4),        NonRecoverable(5) 
    ''' </returns>
    Public Function NetworkAgent_getSNMPHWHDelliDrac_CPU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal CPUIndex As String) As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return 0

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                ' A zero timeout is replaced by 6000 ms before the GET by writing to Cred itself;
                ' the other functions in this module use 10000 ms for the same case.
                If Cred.Timeout = 0 Then Cred.Timeout = 6000

                Dim SNMPReply As PelbeVel.SNMP_Data = Nothing
                ' CPUIndex is concatenated without checks and selects the table row, so CPUIndex
                ' "1.1" reads ...1100.30.1.5.1.1.
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.1100.30.1.5." & CPUIndex, Cred, Cred.Timeout)
                ' A Nothing reply drops through to End Function, so the Long default 0 is
                ' returned, as in the Status False and non-numeric cases.
                If Not IsNothing(SNMPReply) Then
                    If SNMPReply.Status Then
                        If IsNumeric(SNMPReply.Value) Then
                            ' Per the summary, 2 means OK and 3 to 5 run from NonCritical to
                            ' NonRecoverable; 0 is not among the listed codes, so it marks a
                            ' failed or non-numeric read.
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
    ''' Get Dell iDrac Memory Health using OID : 1.3.6.1.4.1.674.10892.5.4.1100.50.1.5.1.x
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns>PelbeVel.SNMP_Data</returns>
    Public Function NetworkAgent_getSNMPHWHDelliDrac_Mem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal MemIndex As String) As PelbeVel.SNMP_Data
        Try
            ' This Nothing, and the Nothing from an unknown agent or an exception, differs from
            ' the Status False object built below for a missing reply, so callers meet two forms
            ' of failure.
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                Dim SNMPReply As PelbeVel.SNMP_Data
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.1100.50.1.5.1." & MemIndex, Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    ' The reply is passed through unexamined, so a Status False or non-numeric
                    ' Value from the agent reaches the caller as is, and reading the health code
                    ' is left to the caller.
                    Return SNMPReply
                Else
                    ' Only Status and StatusText are assigned on this substitute, which lets a
                    ' caller show the text without a Nothing check on the reply.
                    SNMPReply = New PelbeVel.SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Dell iDrac Memory Health"
                    Return SNMPReply
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Get Dell iDrac Disk Health OID 1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.24.x
    ''' </summary>
    ''' <param name="NetworkAgentID"></param>
    ''' <param name="IPAddress"></param>
    ''' <param name="Cred"></param>
    ''' <returns>PelbeVel.SNMP_Data</returns>
    Public Function NetworkAgent_getSNMPHWHDelliDrac_Disk(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal DiskIndex As String) As PelbeVel.SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000


                Dim SNMPReply As PelbeVel.SNMP_Data
                ' The disk status column sits under ...5.5.1.20.130.4.1.24 rather than the ...5.4
                ' branch of the other queries. DiskIndex "2" reads ...4.1.24.2, the instance the
                ' summary lists with codes 1 UNKNOWN to 4 CRITICAL.
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.24." & DiskIndex, Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    Return SNMPReply
                Else
                    SNMPReply = New PelbeVel.SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Dell iDrac Disk Health"
                    Return SNMPReply
                End If
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Reads the status of one power supply row, with the parameter named DiskIndex appended to the
    ''' PSU status column, so "1" queries ...600.12.1.5.1.1; Nothing and Status False follow the
    ''' memory function.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHDelliDrac_PSU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal DiskIndex As String) As PelbeVel.SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing


            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000

                Dim SNMPReply As PelbeVel.SNMP_Data
                ' iDRACSystemPSUName 1.3.6.1.4.1.674.10892.5.4.600.12.1.2.1.
                ' iDRACSystemPSUStatus 1.3.6.1.4.1.674.10892.5.4.600.12.1.5.1.
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.600.12.1.5.1." & DiskIndex, Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    Return SNMPReply
                Else
                    SNMPReply = New PelbeVel.SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Dell iDrac PSU Health"
                    Return SNMPReply
                End If
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Reads one temperature probe status row from the ...700.20.1.5.1 column using DiskIndex as
    ''' the row; the probe name column noted below is not queried here.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHDelliDrac_Temp(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal DiskIndex As String) As PelbeVel.SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000


                Dim SNMPReply As PelbeVel.SNMP_Data
                '3.6.1.4.1.674.10892.5.4.700.20.1.2.1.1 = STRING: "System Board
                ' 1.3.6.1.4.1.674.10892.5.4.700.20.1.5.1.1 = 
                ' iDRACTemperatureProbeStatus
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.700.20.1.5.1." & DiskIndex, Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    Return SNMPReply
                Else
                    SNMPReply = New PelbeVel.SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Dell iDrac Temp Health"
                    Return SNMPReply
                End If
            End If

        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Reads one fan row from the ...700.12.1.5.1 column with DiskIndex as the row index; a missing
    ''' reply becomes Status False with a FAN-specific StatusText.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHDelliDrac_FAN(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal DiskIndex As String) As PelbeVel.SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing


            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000

                Dim SNMPReply As PelbeVel.SNMP_Data
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.700.12.1.5.1." & DiskIndex, Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    Return SNMPReply
                Else
                    SNMPReply = New PelbeVel.SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Dell iDrac FAN Health"
                    Return SNMPReply
                End If
            End If

        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Reads one voltage probe status row by appending VoltageIndex to ...600.20.1.5.1; the result
    ''' follows the same pass-through and Nothing rules as the other SNMP_Data functions here.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHDelliDrac_Voltage(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal VoltageIndex As String) As PelbeVel.SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing


            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000

                Dim SNMPReply As PelbeVel.SNMP_Data
                '  iDRACVoltageProbeStatus  1.3.6.1.4.1.674.10892.5.4.600.20.1.5.1.
                SNMPReply = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.600.20.1.5.1." & VoltageIndex, Cred, Cred.Timeout)
                If Not IsNothing(SNMPReply) Then
                    Return SNMPReply
                Else
                    SNMPReply = New PelbeVel.SNMP_Data
                    SNMPReply.Status = False
                    SNMPReply.StatusText = "Failed to get Dell iDrac Voltage Health"
                    Return SNMPReply
                End If
            End If

        Catch ex As Exception
        End Try
    End Function
#End Region
End Module
