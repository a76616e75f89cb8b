''' <summary>
''' Builds one CPU monitor per row of a Cisco CPU table, walked in bulk through a network agent.
''' Without a NetworkAgentID nothing is queried and Nothing is returned, as it also is when the walk
''' returns Nothing or throws.
''' </summary>
Module NetworkAgent_DiscoverHostRessourcesCiscoFTD
    Function NetworkAgent_DiscoverHostRessources_Cisco_Firepower_CPURAW_Monitor(ByVal NetworkAgentID As String, IPAddress As String, Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim CPUMons As New ArrayList
        Dim CPU_Walk As List(Of PelbeVel.SNMP_Walk_Data)

        Try

            ' A Timeout of 0 is replaced with 10000 before the walk uses it.
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            If String.IsNullOrEmpty(NetworkAgentID) Then Return Nothing
            CPU_Walk = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.109.1.1.1.1.8", Cred, Cred.Timeout, PelbeVel.SNMPWalkMethod.BULK)

            If Not IsNothing(CPU_Walk) Then

                For Each CPU As PelbeVel.SNMP_Walk_Data In CPU_Walk

                    Dim CPU_OID_Sperator() As String = Split(CPU.OID, ".")
                    Dim CPU_INDEX As String

                    ' The last OID component names the CPU, so an OID ending in .19 gives "CPU
                    ' #19", while the monitor keeps the full OID.
                    CPU_INDEX = CPU_OID_Sperator(CPU_OID_Sperator.Length - 1)
                    Dim Mon As New PelbeVel.SNMPMonitorConfiguration
                    Mon.MonType = PelbeVel.MonitorType.SNMP
                    Mon.MonAgentType = PelbeVel.MonitorAgentType.CORE
                    Mon.OID = CPU.OID
                    Mon.Description = "CPU #" & CPU_INDEX
                    Mon.Active = True
                    CPUMons.Add(Mon)
                Next
                Return CPUMons

            Else 'If Not IsNothing(CPU_Walk) Then

                Return Nothing

            End If 'If Not IsNothing(CPU_Walk) Then
        Catch ex As Exception
            Return Nothing

        Finally
            CPU_Walk = Nothing
        End Try 'Try


    End Function

End Module
