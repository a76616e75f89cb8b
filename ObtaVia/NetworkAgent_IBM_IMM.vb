''' <summary>
''' Network Agent - IBM IMM Specific Modules
''' </summary>
Module NetworkAgent_IBM_IMM

#Region "HW Health - IBM IMM"
    ''' <summary>
    ''' MemIndex selects the table row and is appended to the OID after a dot, so MemIndex "3" reads
    ''' "1.3.6.1.4.1.2.3.51.3.1.5.21.1.8.3". It is concatenated without any check, so an empty value
    ''' leaves the OID ending in a dot.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHIBM_IMM_Mem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal MemIndex As String) As PelbeVel.SNMP_Data
        Dim mysnmp As PelbeVel.SNMP_Data
        Dim mysnmpreturn As PelbeVel.SNMP_Data

        Try
            ' An empty ID, an unknown agent and any exception all end with Nothing, because the
            ' empty Catch falls through to End Function. Only a Nothing reply from
            ' NetworkAgent_SNMPGet produces a failure object with Status False.
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return Nothing

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' A zero timeout is replaced by 10000, written into Cred.Timeout, and that value
                ' is then passed to the get. A Nothing Cred throws here, and the function returns
                ' Nothing.
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                mysnmpreturn = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.5.21.1.8." & MemIndex, Cred, Cred.Timeout)
                If mysnmpreturn IsNot Nothing Then
                    ' The reply is handed back whatever its Status, so callers must check Status
                    ' themselves. The health value itself is not interpreted here.
                    Return mysnmpreturn
                Else
                    mysnmp = New PelbeVel.SNMP_Data
                    mysnmp.Status = False
                    mysnmp.StatusText = "Failed to get IBM IMM Memory Health"
                    Return mysnmp
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' This uses the same flow as the memory getter with a different table. The parameter is still
    ''' named MemIndex, but here it is the row index appended to the disk OID.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHIBM_IMM_Disk(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal MemIndex As String) As PelbeVel.SNMP_Data
        Dim mysnmp As PelbeVel.SNMP_Data
        Dim mysnmpreturn As PelbeVel.SNMP_Data

        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return Nothing

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                mysnmpreturn = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.12.2.1.3." & MemIndex, Cred, Cred.Timeout)
                ' As in the other getters here, only a Nothing reply is converted into a failure
                ' object, and its StatusText names the disk check.
                If mysnmpreturn IsNot Nothing Then
                    Return mysnmpreturn
                Else
                    mysnmp = New PelbeVel.SNMP_Data
                    mysnmp.Status = False
                    mysnmp.StatusText = "Failed to get IBM IMM Disk Health"
                    Return mysnmp
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' This is the PSU variant of the same flow: a default timeout of 10000, MemIndex appended as
    ''' the row index, and Nothing on an empty ID, an unknown agent or an exception.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHIBM_IMM_PSU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal MemIndex As String) As PelbeVel.SNMP_Data
        Dim mysnmp As PelbeVel.SNMP_Data
        Dim mysnmpreturn As PelbeVel.SNMP_Data

        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return Nothing

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                mysnmpreturn = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.11.2.1.6." & MemIndex, Cred, Cred.Timeout)
                If mysnmpreturn IsNot Nothing Then
                    Return mysnmpreturn
                Else
                    mysnmp = New PelbeVel.SNMP_Data
                    mysnmp.Status = False
                    mysnmp.StatusText = "Failed to get IBM IMM PSU Health"
                    Return mysnmp
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' This is the fan variant. Only the OID prefix and the failure text differ from the other five
    ''' getters in this module.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHIBM_IMM_FAN(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal MemIndex As String) As PelbeVel.SNMP_Data
        Dim mysnmp As PelbeVel.SNMP_Data
        Dim mysnmpreturn As PelbeVel.SNMP_Data

        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return Nothing

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                mysnmpreturn = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.3.2.1.10." & MemIndex, Cred, Cred.Timeout)
                If mysnmpreturn IsNot Nothing Then
                    Return mysnmpreturn
                Else
                    mysnmp = New PelbeVel.SNMP_Data
                    mysnmp.Status = False
                    mysnmp.StatusText = "Failed to get IBM IMM Fan Health"
                    Return mysnmp
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' This is the temperature variant. The reading comes back unconverted in the SNMP_Data Value,
    ''' so any scaling is left to the caller.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHIBM_IMM_Temp(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal MemIndex As String) As PelbeVel.SNMP_Data
        Dim mysnmp As PelbeVel.SNMP_Data
        Dim mysnmpreturn As PelbeVel.SNMP_Data

        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return Nothing

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                mysnmpreturn = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.1.2.1.11." & MemIndex, Cred, Cred.Timeout)
                If mysnmpreturn IsNot Nothing Then
                    Return mysnmpreturn
                Else
                    mysnmp = New PelbeVel.SNMP_Data
                    mysnmp.Status = False
                    mysnmp.StatusText = "Failed to get IBM IMM Temperature Health"
                    Return mysnmp
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' This is the voltage variant. Like temperature, it reads column 11, but from a different
    ''' table (2 instead of 1), and it returns the raw reply.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHIBM_IMM_Voltage(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal MemIndex As String) As PelbeVel.SNMP_Data
        Dim mysnmp As PelbeVel.SNMP_Data
        Dim mysnmpreturn As PelbeVel.SNMP_Data

        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Return Nothing

            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000
                mysnmpreturn = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2.3.51.3.1.2.2.1.11." & MemIndex, Cred, Cred.Timeout)
                If mysnmpreturn IsNot Nothing Then
                    Return mysnmpreturn
                Else
                    mysnmp = New PelbeVel.SNMP_Data
                    mysnmp.Status = False
                    mysnmp.StatusText = "Failed to get IBM IMM Voltage Health"
                    Return mysnmp
                End If
            End If
        Catch ex As Exception

        End Try
    End Function
#End Region

End Module
