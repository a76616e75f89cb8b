''' <summary>
''' Builds SNMP monitor configurations for a host's CPUs and storage areas from HOST-RESOURCES-MIB
''' data fetched through a network agent. CPU rows come from a bulk walk of hrProcessorLoad, giving
''' one monitor per processor. Storage data comes from a getnext array over hrStorageTable columns:
''' index rows create storage monitors, and description rows name them through
''' StorageMonArrayAddDescription. CPU and storage monitors are returned together in one ArrayList.
''' </summary>
Module NetworkAgent_DiscoverHostRessources

    ''' <summary>
    ''' Returns Nothing when the storage request returns Nothing or anything throws, which also
    ''' drops any CPU monitors already built. A CPU walk that returns Nothing only leaves the CPU
    ''' part empty.
    ''' </summary>
    Function NetworkAgent_DiscoverHostResouces(NetworkAgentID As String, IPAddress As String, Cred As PelbeVel.DeviceCredential) As ArrayList

        Dim CPUMons As ArrayList
        Dim CPU_Walk As List(Of PelbeVel.SNMP_Walk_Data)
        Dim SNMPTypeToOID As PelbeVel.SNMP_Data_Value
        Try
            CPUMons = New ArrayList
            CPU_Walk = NetworkAgent_getHostRessources_CPU_OIDS(NetworkAgentID, IPAddress, Cred)

            If Not IsNothing(CPU_Walk) Then
                ' CPU_Index starts at 0, so descriptions run "CPU 0", "CPU 1" in walk order. OID
                ' keeps the full walked OID of each processor row.
                Dim CPU_Index As Integer
                For Each CPU As PelbeVel.SNMP_Walk_Data In CPU_Walk
                    Dim Mon As New PelbeVel.SNMPMonitorConfiguration
                    Mon.MonType = PelbeVel.MonitorType.SNMP
                    Mon.MonAgentType = PelbeVel.MonitorAgentType.CORE
                    Mon.OID = CPU.OID
                    Mon.Description = "CPU " & CPU_Index.ToString
                    Mon.Active = True
                    CPUMons.Add(Mon)
                    CPU_Index += 1
                Next
            End If

            '------HOST RESSOURCES STORAGE
            Dim mSNMPTypeToOIDs As New List(Of PelbeVel.SNMP_Data_Value)
            ' Columns 1 to 6 of hrStorageEntry are requested (index, type, description, allocation
            ' units, size, used), but only the index and description columns are used below.
            SNMPTypeToOID = New PelbeVel.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.1", PelbeVel.SNMP_DataType.OctetString, Nothing)
            mSNMPTypeToOIDs.Add(SNMPTypeToOID)
            SNMPTypeToOID = New PelbeVel.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.2", PelbeVel.SNMP_DataType.OctetString, Nothing)
            mSNMPTypeToOIDs.Add(SNMPTypeToOID)
            SNMPTypeToOID = New PelbeVel.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.3", PelbeVel.SNMP_DataType.OctetString, Nothing)
            mSNMPTypeToOIDs.Add(SNMPTypeToOID)
            SNMPTypeToOID = New PelbeVel.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.4", PelbeVel.SNMP_DataType.OctetString, Nothing)
            mSNMPTypeToOIDs.Add(SNMPTypeToOID)
            SNMPTypeToOID = New PelbeVel.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.5", PelbeVel.SNMP_DataType.OctetString, Nothing)
            mSNMPTypeToOIDs.Add(SNMPTypeToOID)
            SNMPTypeToOID = New PelbeVel.SNMP_Data_Value("1.3.6.1.2.1.25.2.3.1.6", PelbeVel.SNMP_DataType.OctetString, Nothing)
            mSNMPTypeToOIDs.Add(SNMPTypeToOID)
            Dim Storage_Walk As List(Of PelbeVel.SNMP_Walk_Data)
            Storage_Walk = NetworkAgentService.NetworkAgent_SNMPgetnextArray(NetworkAgentID, IPAddress, mSNMPTypeToOIDs, Cred, 3000)
            If Not IsNothing(Storage_Walk) Then


                Dim StorageRootIndexes As New ArrayList
                For Each Storage As PelbeVel.SNMP_Walk_Data In Storage_Walk
                    ' Select Case True runs the first Case whose test is True; rows from the other
                    ' requested columns match neither and are ignored.
                    Select Case True
                        Case Storage.OID.StartsWith("1.3.6.1.2.1.25.2.3.1.1") 'Root Index for Storage
                            Dim mOIDSplit() As String = Split(Storage.OID, ".")
                            ' The storage index is the last OID component, so
                            ' 1.3.6.1.2.1.25.2.3.1.1.31 gives 31, stored as the monitor's OID
                            ' text.
                            Dim StorageIndex As Long = CLng(mOIDSplit(mOIDSplit.Length - 1))
                            Dim Mon As New PelbeVel.SNMPMonitorConfiguration
                            Mon.MonAgentType = PelbeVel.MonitorAgentType.CORE
                            Mon.MonType = PelbeVel.MonitorType.HR_STORAGE_OID
                            Mon.OID = CStr(StorageIndex)
                            StorageRootIndexes.Add(Mon)
                        Case Storage.OID.StartsWith("1.3.6.1.2.1.25.2.3.1.3") 'Storage Description
                            ' A description can attach only to a monitor created earlier, so the
                            ' index row for a storage entry must come before its description row
                            ' in Storage_Walk.
                            StorageRootIndexes = StorageMonArrayAddDescription(StorageRootIndexes, Storage.OID, Storage.Value.ToString)

                    End Select
                Next
                ' StorageRootIndexes is Nothing if StorageMonArrayAddDescription hit an exception,
                ' because that function then returns Nothing.
                If Not IsNothing(StorageRootIndexes) Then
                    If StorageRootIndexes.Count > 0 Then CPUMons.AddRange(StorageRootIndexes.ToArray)
                End If

                Return CPUMons
            Else

                Return Nothing
            End If


        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Compares the last OID component with each monitor's OID text and sets the description on
    ''' every monitor with that index. Monitors are changed in place and the same list is returned.
    ''' </summary>
    Private Function StorageMonArrayAddDescription(ByVal StorageMonArray As ArrayList, ByVal OID As String, ByVal Description As String) As ArrayList
        Try
            If OID.StartsWith(".") Then OID = OID.Remove(0, 1)
            Dim mOIDSplit() As String = Split(OID, ".")
            Dim StorageIndex As Long = CLng(mOIDSplit(mOIDSplit.Length - 1))
            For Each S As PelbeVel.SNMPMonitorConfiguration In StorageMonArray
                If StorageIndex = CLng(S.OID) Then
                    S.Description = Description
                End If
            Next

            Return StorageMonArray
        Catch ex As Exception

        End Try
    End Function

    Function NetworkAgent_getHostRessources_CPU_OIDS(NetworkAgentID As String, ipaddress As String, Cred As PelbeVel.DeviceCredential) As List(Of PelbeVel.SNMP_Walk_Data)
        Try
            Dim CPU_HR_OIDS As ArrayList = New ArrayList
            Dim Walk As New PelbeVel.SNMPWalkCollection

            ' A bulk walk of hrProcessorLoad with a fixed 3000 timeout. An exception yields
            ' Nothing, which the caller treats as having no CPUs.
            Return NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, ipaddress, "1.3.6.1.2.1.25.3.3.1.2", Cred, 3000, PelbeVel.SNMPWalkMethod.BULK)

        Catch ex As Exception

            Return Nothing
        End Try


    End Function


End Module
