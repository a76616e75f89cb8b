''' <summary>
''' Discovers storage entries on EqualLogic arrays and reads their allocation figures through a
''' network agent over SNMP. Discovery runs a GET-NEXT on three column prefixes. It turns each
''' returned name-column entry into an active SNMPHostStorage monitor whose OID is the row suffix
''' that getStorageID_EQUALLOGIC extracts. That suffix has the form the usage function appends to
''' its two column OIDs; that function fetches both values in one array GET and returns them with
''' their difference as three strings. The usage function returns an SNMP_Data on every path, with
''' Status and StatusText reporting the outcome, while discovery returns Nothing on a missing reply
''' or an exception.
''' </summary>
Module NetworkAgent_Equllogic
#Region "Equallogic Fonctions"

    ''' <summary>
    ''' On success, Value is an ArrayList of three strings in this order: the ...1.1.8 reading, the
    ''' ...7.1.13 reading, and the first minus the second. For example, 1000 and 250 give "1000",
    ''' "250", "750".
    ''' </summary>
    Public Function NetworkAgent_getEqullogicHostRessourcesStorageUsed(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As PelbeVel.DeviceCredential, ByVal StorageIndexStr As String) As PelbeVel.SNMP_Data
        Dim SNMPData As New PelbeVel.SNMP_Data
        Dim SNMPDataValue As New List(Of PelbeVel.SNMP_Data_Value)
        Dim dataDataValue As PelbeVel.SNMP_Data_Value
        Try
            ' Only ProtocolVersion 2 or 3 passes. Any other value returns Status False without
            ' querying the agent.
            If Cred.ProtocolVersion <> 2 AndAlso Cred.ProtocolVersion <> 3 Then
                SNMPData.OID = StorageIndexStr
                SNMPData.StatusText = "Equallogic Storage : SNMP Version 2 or 3 Should be used instead of SNMP Version 1"
                SNMPData.Status = False
                Return SNMPData
            End If

            ' Storage allocation unit total
            '1.3.6.1.4.1.12740.5.1.7.1.1.8.0.0.0.1
            dataDataValue = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.1.1.8." & StorageIndexStr, PelbeVel.SNMP_DataType.Integer, Nothing)
            SNMPDataValue.Add(dataDataValue)

            '   1.3.6.1.4.1.12740.5.1.7.7.1.13.0.0.0.1            
            dataDataValue = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.7.1.13." & StorageIndexStr, PelbeVel.SNMP_DataType.Integer, Nothing)
            SNMPDataValue.Add(dataDataValue)

            Dim allocation As Long
            Dim allocatUnits As Long
            Dim TotalStorageUsed As Long

            Const TIMEOUT As Integer = 10000
            ' Both OIDs travel in one NetworkAgent_SNMPgetArray request with a fixed 10000 ms
            ' timeout; Cred.Timeout is not consulted.
            Dim SNMPValues As List(Of PelbeVel.SNMP_Walk_Data) = NetworkAgentService.NetworkAgent_SNMPgetArray(NetworkAgentID, ipaddress, SNMPDataValue, Cred, TIMEOUT)
            If Not IsNothing(SNMPValues) Then
                ' Exactly two results are required; any other count, including a partial reply,
                ' yields Status False with "No data".
                If SNMPValues.Count = 2 Then
                    Dim StorageAllocation As New ArrayList
                    For Each SNMPData1 As PelbeVel.SNMP_Walk_Data In SNMPValues

                        ' Results are matched by exact OID text, so their order does not matter. A
                        ' returned OID written differently from the requested one matches neither
                        ' case, and that value stays 0 in the subtraction.
                        Select Case SNMPData1.OID
                            Case "1.3.6.1.4.1.12740.5.1.7.1.1.8." & StorageIndexStr
                                ' Value is converted implicitly to Long; a non-numeric value
                                ' throws and lands in the Catch, which returns Status False with
                                ' the exception message.
                                allocation = SNMPData1.Value
                            Case "1.3.6.1.4.1.12740.5.1.7.7.1.13." & StorageIndexStr
                                allocatUnits = SNMPData1.Value
                        End Select
                    Next

                    TotalStorageUsed = (allocation - allocatUnits)

                    StorageAllocation.Add(allocation.ToString)
                    StorageAllocation.Add(allocatUnits.ToString)
                    StorageAllocation.Add(TotalStorageUsed.ToString)

                    SNMPData.OID = StorageIndexStr
                    SNMPData.Value = StorageAllocation
                    SNMPData.StatusText = "OK"
                    SNMPData.Status = True
                    Return SNMPData
                Else
                    SNMPData.OID = StorageIndexStr
                    SNMPData.Status = False
                    SNMPData.StatusText = "No data"
                    Return SNMPData
                End If
            Else
                SNMPData.OID = StorageIndexStr
                SNMPData.StatusText = "No data"
                SNMPData.Status = False
                Return SNMPData
            End If
        Catch ex As Exception
            SNMPData.OID = StorageIndexStr
            SNMPData.StatusText = "Error in getEqullogicHostRessourcesStorageUsed " & ex.Message
            SNMPData.Status = False
            Return SNMPData
        Finally
            ' Clearing these locals leaves SNMPData untouched, and it has already been returned.
            SNMPDataValue = Nothing
            dataDataValue = Nothing
        End Try
    End Function

    Public Function NetworkAgent_DiscoverHostResoucesEquallogic(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As ArrayList
        Dim DataList As ArrayList
        Dim Item As PelbeVel.SNMPMonitorConfiguration
        Dim SNMPDataValueList As List(Of PelbeVel.SNMP_Data_Value)
        Dim SNMPDataValue As PelbeVel.SNMP_Data_Value
        Dim SNMPData_List As List(Of PelbeVel.SNMP_Walk_Data)
        Try
            DataList = New ArrayList
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                ' Only a non-empty agent ID is checked, so an unknown agent gives an empty list
                ' while an empty ID skips the check and still queries.
                If Not NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then
                    Return DataList
                End If
            End If
            '' Next Resources

            '   Sub-Storage #1: Added : 1/20/2009, 4:05:09 PM 1.3.6.1.4.1.12740.5.1.7.1.1.4.0.0.0.1          
            '' 1.3.6.1.4.1.12740.5.1.7.1.1.4.0.0.0.1 = STRING: "Sub-Storage #1: Added : 1/20/2009, 4:05:09 PM"

            SNMPDataValueList = New List(Of PelbeVel.SNMP_Data_Value)

            '' Storage name
            '1.3.6.1.4.1.12740.5.1.7.1.1.4.0.0.0.1
            SNMPDataValue = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.1.1.4", PelbeVel.SNMP_DataType.Integer, Nothing)
            SNMPDataValueList.Add(SNMPDataValue)


            '' Storage allocation unit total
            '1.3.6.1.4.1.12740.5.1.7.1.1.8.0.0.0.1
            SNMPDataValue = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.1.1.8", PelbeVel.SNMP_DataType.Integer, Nothing)
            SNMPDataValueList.Add(SNMPDataValue)

            '' Storage Blocks Total
            '1.3.6.1.4.1.12740.5.1.7.7.1.13.0.0.0.1
            SNMPDataValue = New PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.7.1.13", PelbeVel.SNMP_DataType.Integer, Nothing)
            SNMPDataValueList.Add(SNMPDataValue)

            ' GET-NEXT returns entries that follow each column prefix, so the OIDs come back with
            ' their row suffix attached, such as ...1.1.4.0.0.0.1.
            SNMPData_List = NetworkAgentService.NetworkAgent_SNMPgetnextArray(NetworkAgentID, IPAddress, SNMPDataValueList, Cred, 10000)
            ''  Data gathering
            If Not IsNothing(SNMPData_List) Then
                For Each SNMP_Data As PelbeVel.SNMP_Walk_Data In SNMPData_List
                    ' Only name-column entries produce a monitor item, and the ...1.1.8 and
                    ' ...7.1.13 results are ignored here. The trailing dot keeps the test from
                    ' matching a sibling column such as ...1.1.40.
                    If SNMP_Data.OID.StartsWith("1.3.6.1.4.1.12740.5.1.7.1.1.4.") = True Then
                        Item = New PelbeVel.SNMPMonitorConfiguration
                        Item.MonAgentType = PelbeVel.MonitorAgentType.SNMP
                        Item.MonType = PelbeVel.MonitorType.SNMPHostStorage
                        Item.OID = getStorageID_EQUALLOGIC(SNMP_Data.OID)
                        Item.Description = SNMP_Data.Value.ToString
                        Item.Active = True
                        DataList.Add(Item)
                    End If
                Next
                ' Clearing DataList in Finally does not reach the caller, because the Return value
                ' is evaluated before Finally runs.
                Return DataList
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            DataList = Nothing
            Item = Nothing
            SNMPDataValueList = Nothing
            SNMPDataValue = Nothing
            SNMPData_List = Nothing
        End Try
    End Function

    Private Function getStorageID_EQUALLOGIC(ByVal Oid As String) As String
        Dim Value As String
        Try
            '' 1.3.6.1.4.1.12740.5.1.7.1.1.4
            Value = Replace(Oid, "1.3.6.1.4.1.12740.5.1.7.1.1.4", "")
            Value = Right(Value, Value.Length - 1)
            Return Value
        Catch ex As Exception
            Return ""
        End Try

    End Function

#End Region
End Module
