Imports PelbeVel
''' <summary>
''' Walks the Cisco Firepower CPU subtree over SNMP and turns each returned row into one active CPU
''' monitor configuration. A walk that returns Nothing, or any exception, yields Nothing, while an
''' empty walk yields an empty list.
''' </summary>
Module DiscoverHostRessourcesCiscoFTD

    ''' <summary>
    ''' Return list of Monitor to create
    ''' </summary>
    Public Function DiscoverHostRessources_Cisco_Firepower_CPURAW_Monitor(ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        Dim SNMPInfo As New NSSnmpInfo.SNMP_Info
        Dim WalkData As List(Of SNMP_Walk_Data)
        Dim Monitor_List As New ArrayList
        Dim OIDValue As String
        Dim SNMPMonitorConfiguration As SNMPMonitorConfiguration
        Try


            ' A zero timeout counts as unset, so the walk is never run with 0.
            If Cred.Timeout = 0 Then Cred.Timeout = 10000

            WalkData = SNMPInfo.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.9.9.109.1.1.1.1.8", Cred.Timeout, 1)
            If Not IsNothing(WalkData) Then
                For Each Wd As SNMP_Walk_Data In WalkData
                    ' The row index is the last OID segment, so "...109.1.1.1.1.8.3" gives "CPU
                    ' #3".
                    OIDValue = Split(Wd.OID, ".")(Split(Wd.OID, ".").Length - 1)
                    SNMPMonitorConfiguration = New SNMPMonitorConfiguration
                    SNMPMonitorConfiguration.MonType = MonitorType.CPU
                    SNMPMonitorConfiguration.MonAgentType = MonitorAgentType.None
                    ' The full walked OID is stored, unlike the iDRAC monitors, which store only
                    ' an index.
                    SNMPMonitorConfiguration.OID = Wd.OID
                    SNMPMonitorConfiguration.Description = "CPU #" & OIDValue
                    SNMPMonitorConfiguration.Active = True
                    Monitor_List.Add(SNMPMonitorConfiguration)
                Next
                Return Monitor_List
            Else
                ' Keeping Nothing separate from an empty list lets callers tell a failed walk from
                ' a device with no CPU rows.
                Return Nothing
            End If
        Catch ex As Exception
            ' A partly filled list is discarded, so callers never receive a partial set of
            ' monitors.
            Return Nothing
        Finally
            ' Clearing these locals does not affect the list already handed to Return.
            WalkData = Nothing
            SNMPInfo = Nothing
            SNMPMonitorConfiguration = Nothing
            OIDValue = Nothing
        End Try
    End Function
End Module
