' Reads single SNMP values for a device and parses a version string out of a comma-separated
' system description. The read goes through the device's network agent when it has a
' NetworkAgentID, and is made locally otherwise. Any failure, missing credential or unknown agent
' gives an empty string instead of an error.
Partial Module HWInventory
    Public Function SNMPGetOctetStringByDeviceSettings(ByVal Device As PelbeVel.DeviceSettings, OID As String) As String
        Dim SNMP As String = ""
        Dim SNMP_Info As PelbeVel.SNMP_Data
        Dim SNMPInfo As NSSnmpInfo.SNMP_Info
        Try
            If IsNothing(Device.CredentialSNMP) Then Return ""
            If Not String.IsNullOrEmpty(Device.NetworkAgentID) Then
                ' If the agent is not known, SNMP_Info is never assigned and stays Nothing, so the
                ' checks below end in an empty string.
                If NetworkAgentService.NetworkAgentExist(Device.NetworkAgentID) Then
                    SNMP_Info = NetworkAgentService.NetworkAgent_SNMPGet(Device.NetworkAgentID, Device.IPAddress, OID, Device.CredentialSNMP, Device.CredentialSNMP.Timeout)
                Else
                End If
            Else
                SNMPInfo = New NSSnmpInfo.SNMP_Info
                SNMP_Info = SNMPInfo.getSNMP_Data(Device.IPAddress, Device.CredentialSNMP.CommunityRead, "", OID, Device.CredentialSNMP.ProtocolVersion)

            End If


            If Not IsNothing(SNMP_Info) Then
                If SNMP_Info.Status Then
                    If Not IsNothing(SNMP_Info.Value) Then
                        SNMP = CStr(SNMP_Info.Value)
                    Else
                        SNMP = ""
                    End If
                Else
                    SNMP = ""
                End If
            Else
                SNMP = ""

            End If
            Return SNMP
        Catch ex As Exception
            Return ""
        Finally
            SNMP_Info = Nothing
            SNMPInfo = Nothing
        End Try
    End Function
    Public Function SNMPgetIOSVersionFromSystemDescription(DeviceDescription As String) As String
        Dim IOS_Version As String = ""

        Try
            Dim SplitOS() As String
            SplitOS = Split(DeviceDescription, ",")
            If Not IsNothing(SplitOS) Then
                ' At least four comma-separated fields are needed, and the third is the one used.
                ' For "a, b, Version 1.2, c" the third field " Version 1.2" becomes "1.2". With
                ' fewer fields the result is empty.
                If SplitOS.Length > 3 Then
                    IOS_Version = CStr(SplitOS(2)) 'IOS-Version
                    IOS_Version = IOS_Version.Replace(" Version ", "")
                Else
                End If

            End If
            Return IOS_Version
        Catch ex As Exception
            Return IOS_Version
        End Try
    End Function
End Module
