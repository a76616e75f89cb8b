''' <summary>
''' Network Agent - Kemp Module
''' </summary>
Module NetworkAgent_Kemp

#Region "Kemp"
    ''' <summary>
    ''' Each failure branch returns an SNMP_Data with Status False and a StatusText naming the
    ''' cause: no ID, no agent access, a Nothing reply or the exception message. Callers can
    ''' therefore read the reason instead of getting Nothing or 0.
    ''' </summary>
    Public Function NetworkAgent_getSNMPKemp_CPU_5Min(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As PelbeVel.SNMP_Data
        Dim MySnmp As PelbeVel.SNMP_Data

        Try
            ' The 10000 default is applied before the ID check. A Nothing Cred throws here and is
            ' reported through the Catch branch.
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            If String.IsNullOrEmpty(NetworkAgentID) = True Then
                MySnmp = New PelbeVel.SNMP_Data
                MySnmp.Status = False
                MySnmp.StatusText = "Failed to get Kemp CPU Utilization : No NetworkAgentID"
                Return MySnmp
            End If
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                ' A reply is returned unmodified whatever its Status. The CPU value is read with a
                ' single get rather than a table walk.
                MySnmp = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.10.1.3.2", Cred, Cred.Timeout)
                If MySnmp IsNot Nothing Then
                    Return MySnmp
                Else
                    MySnmp = New PelbeVel.SNMP_Data
                    MySnmp.Status = False
                    MySnmp.StatusText = "Failed to get Kemp CPU Utilization"
                    Return MySnmp
                End If
            Else
                MySnmp = New PelbeVel.SNMP_Data
                MySnmp.Status = False
                MySnmp.StatusText = "Failed to get Kemp CPU Utilization : No Access to Network Agent"
                Return MySnmp
            End If
        Catch ex As Exception
            MySnmp = New PelbeVel.SNMP_Data
            MySnmp.Status = False
            MySnmp.StatusText = "Failed to get Kemp CPU Utilization : " & ex.Message.ToString
            Return MySnmp
        Finally
            ' Clearing MySnmp after Return has captured the reference does not affect the returned
            ' object.
            MySnmp = Nothing

        End Try
    End Function
    ''' <summary>
    ''' This follows the same flow as the CPU getter, but with a 5000 default timeout and no
    ''' Finally. It reads the same OID as NetworkAgent_getSNMPCiscoFTD_TotalMem, returned unscaled
    ''' as SNMP_Data rather than as a Long.
    ''' </summary>
    Public Function NetworkAgent_getSNMPKempMemTotal(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As PelbeVel.SNMP_Data
        Dim MySnmp As PelbeVel.SNMP_Data

        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 5000
            If String.IsNullOrEmpty(NetworkAgentID) = True Then
                MySnmp = New PelbeVel.SNMP_Data
                MySnmp.Status = False
                MySnmp.StatusText = "Failed to get Kemp Total Memory : No NetworkAgentID"
                Return MySnmp
            End If
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                MySnmp = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.2021.4.5.0", Cred, Cred.Timeout)
                If MySnmp IsNot Nothing Then
                    Return MySnmp
                Else
                    MySnmp = New PelbeVel.SNMP_Data
                    MySnmp.Status = False
                    MySnmp.StatusText = "Failed to get Kemp Total Memory"
                    Return MySnmp
                End If
            Else
                MySnmp = New PelbeVel.SNMP_Data
                MySnmp.Status = False
                MySnmp.StatusText = "Failed to get Kemp Total Memory : No Access to Network Agent"
                Return MySnmp
            End If
        Catch ex As Exception
            MySnmp = New PelbeVel.SNMP_Data
            MySnmp.Status = False
            MySnmp.StatusText = "Failed to get Kemp Total Memory : " & ex.Message.ToString
            Return MySnmp
        End Try
    End Function
    ''' <summary>
    ''' An empty ID or a Nothing reply returns Nothing, because Exit Function leaves the result at
    ''' its default. Any other outcome returns MySnmp with Status set.
    ''' </summary>
    Public Function NetworkAgent_getSNMPKempMemory(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As PelbeVel.SNMP_Data
        Dim MyValueTotal As Long
        Dim MyValueUsed As Long

        Dim MySNMPReturnList As List(Of PelbeVel.SNMP_Walk_Data)
        Dim MySNMPDataList As New List(Of PelbeVel.SNMP_Data_Value)
        Dim MySnmp As New PelbeVel.SNMP_Data
        Dim MySNMPArrayList As New ArrayList

        Dim MyValueFree As Long

        Dim MyMemTotal As PelbeVel.SNMP_Data_Value
        Dim MyMemFree As PelbeVel.SNMP_Data_Value
        Dim MyMemCached As PelbeVel.SNMP_Data_Value
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 5000
            If String.IsNullOrEmpty(NetworkAgentID) = True Then Exit Function
            'Get Total

            MyMemTotal = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.2021.4.5.0", PelbeVel.SNMP_DataType.OctetString, Nothing)
            MySNMPDataList.Add(MyMemTotal)

            MyMemFree = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.2021.4.6.0", PelbeVel.SNMP_DataType.OctetString, Nothing)
            MySNMPDataList.Add(MyMemFree)

            MyMemCached = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.2021.4.11.0", PelbeVel.SNMP_DataType.OctetString, Nothing)
            MySNMPDataList.Add(MyMemCached)

            ' All three OIDs are requested in one NetworkAgent_SNMPgetArray call. Each request
            ' value carries an OctetString type and no value, since only the OID is sent for a
            ' get.
            MySNMPReturnList = NetworkAgentService.NetworkAgent_SNMPgetArray(NetworkAgentID, IPAddress, MySNMPDataList, Cred, Cred.Timeout)

            If MySNMPReturnList Is Nothing Then Exit Function

            For Each _mysnmpvalue As PelbeVel.SNMP_Walk_Data In MySNMPReturnList
                ' Replies are matched by exact OID string, so their order does not matter. An OID
                ' missing from the reply leaves its variable at 0, and any unexpected OID is
                ' ignored.
                Select Case _mysnmpvalue.OID
                    Case "1.3.6.1.4.1.2021.4.5.0"
                        ' CInt converts to a 32-bit Integer, so a reading above Integer.MaxValue
                        ' or a non-numeric string throws and ends in the Catch block. The
                        ' multiplication by 1024 happens in Long, so 2048 becomes 2097152 without
                        ' overflow.
                        MyValueTotal = CInt(_mysnmpvalue.Value.ToString())
                        MyValueTotal = MyValueTotal * 1024
                    Case "1.3.6.1.4.1.2021.4.6.0"
                        MyValueFree = CInt(_mysnmpvalue.Value.ToString())
                        MyValueFree = MyValueFree * 1024
                    Case "1.3.6.1.4.1.2021.4.11.0"
                        MyValueUsed = CInt(_mysnmpvalue.Value.ToString())
                        MyValueUsed = MyValueUsed * 1024
                    Case Else

                End Select
            Next

            ' The list holds three Long values in a fixed order: the total, the total minus the
            ' third OID's value, and that third value. For example, a total of 4000 and a third
            ' value of 1000 give 4096000, 3072000 and 1024000.
            MySNMPArrayList.Add(MyValueTotal)
            MySNMPArrayList.Add(MyValueTotal - MyValueUsed)
            MySNMPArrayList.Add(MyValueUsed)

            ' OID is reported as the total-memory OID, and Value carries the ArrayList, so
            ' consumers must index into it rather than read a number. DataLoss and MonitorStatus
            ' are not set on this path.
            MySnmp.OID = "1.3.6.1.4.1.2021.4.5.0"
            MySnmp.Value = MySNMPArrayList
            MySnmp.StatusText = "OK"
            MySnmp.Status = True
            Return MySnmp
        Catch ex As Exception
            ' MySnmp was created at declaration, so the Catch block can fill it. An exception
            ' raised partway through the loop discards any values already read.
            MySnmp.Status = False
            MySnmp.StatusText = "Failed to get Kemp Memory : " & ex.Message.ToString
            Return MySnmp
        Finally
            MyMemTotal = Nothing
            MyMemFree = Nothing
            MyMemCached = Nothing
            MySNMPArrayList = Nothing
            MySnmp = Nothing
            MySNMPDataList = Nothing
            MySNMPReturnList = Nothing

        End Try
    End Function

#End Region

End Module
