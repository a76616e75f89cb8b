' Reads processor, memory and storage figures from a QNAP device through a network agent. The
' processor and memory functions each send one SNMP get through NetworkAgentService, strip the
' unit text from the reply and convert it. They return a bare Long that is 0 on any failure. The
' storage function requests the total and used figures of one storage index in a single call and
' converts each with QNAP_StorageValue, which turns strings such as "1.5 TB" into bytes.
Imports PelbeVel

Module NetworkAgent_QNAP

    Public Function NetworkAgent_getSNMPQnapCPU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Long
        Dim result As Long
        Try
            ' Exit Function returns the function's implicit value, which is never assigned here,
            ' so this exit yields 0 just as Return result would.
            If String.IsNullOrEmpty(NetworkAgentID) Then
                result = 0
                Exit Function
            End If
            ' When the agent is unknown or the reply is Nothing, no branch sets result and 0 is
            ' returned. The timeout is fixed at 3000, and Cred.Timeout is not read.
            Dim _exist = NetworkAgentService.NetworkAgentExist(NetworkAgentID)

            If _exist Then
                Dim SNMP_RES = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.24681.1.2.1.0", Cred, 3000)

                If Not IsNothing(SNMP_RES) Then
                    If SNMP_RES.Status = True Then
                        Dim value As String = SNMP_RES.Value.ToString()
                        ' The reading arrives with a " %" suffix. "." becomes the current culture's
                        ' decimal separator because CInt parses with the current culture, so
                        ' "12.5 %" is read as 12.5, which CInt rounds to even, giving 12.
                        value = value.Replace(" %", "")
                        value = value.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)

                        result = CInt(value)

                    Else
                        result = 0
                        Exit Function
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        ' Because the Catch is empty, a conversion error on unexpected reply text also ends here,
        ' with result still 0.
        Return result
    End Function

    Public Function NetworkAgent_getSNMPQnapMemTotal(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Long
        Dim result As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then
                result = 0
                Exit Function
            End If
            Dim _exist = NetworkAgentService.NetworkAgentExist(NetworkAgentID)

            If _exist Then
                Dim SNMP_RES = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.24681.1.2.2.0", Cred, 3000)

                If Not IsNothing(SNMP_RES) Then
                    If SNMP_RES.Status = True Then
                        Dim value As String = SNMP_RES.Value.ToString()
                        ' The reading arrives as "<n> MB". The decimal point is swapped for the
                        ' culture's decimal separator, as in the processor query.
                        value = value.Replace(" MB", "")
                        value = value.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)

                        ' CInt(value) * 1024 is Integer arithmetic, and only the last factor is
                        ' Double. "512 MB" gives 512 * 1024 * 1024.0 = 536,870,912, and "512.5 MB"
                        ' reads as 512 because CInt rounds half to even. Readings of 2,097,152 MB
                        ' or more overflow the Integer product, and the empty Catch then gives 0.
                        Dim bytes = CInt(value) * 1024 * 1024.0

                        result = bytes

                    Else
                        result = 0
                        Exit Function
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    Public Function NetworkAgent_getSNMPQnapMemFree(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As Long
        Dim result As Long
        Try
            If String.IsNullOrEmpty(NetworkAgentID) Then
                result = 0
                Exit Function
            End If
            Dim _exist = NetworkAgentService.NetworkAgentExist(NetworkAgentID)

            If _exist Then
                Dim SNMP_RES = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.24681.1.2.3.0", Cred, 3000)

                If Not IsNothing(SNMP_RES) Then
                    If SNMP_RES.Status = True Then
                        ' Parsed exactly as in the total query: the " MB" suffix is removed, the
                        ' number is rounded by CInt and scaled by 1024 * 1024, with 0 on every
                        ' failure path.
                        Dim value As String = SNMP_RES.Value.ToString()
                        value = value.Replace(" MB", "")
                        value = value.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                        Dim bytes = CInt(value) * 1024 * 1024.0
                        result = bytes
                    Else
                        result = 0
                        Exit Function
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns total, free and used bytes for one storage index, with the index echoed in OID. Any
    ''' ProtocolVersion other than 2 or 3 is refused before a query is sent.
    ''' </summary>
    Public Function NetworkAgent_getQNAPHostRessourcesStorageUsed(ByVal NetworkAgentID As String, ByVal ipaddress As String, ByVal Cred As DeviceCredential, ByVal StorageIndexStr As String) As SNMP_Data
        Dim SNMP_RES As New SNMP_Data
        Dim snmp_alloctotalunit As Long
        Dim snmp_usedunit As Long

        Try
            If Cred.ProtocolVersion <> 2 AndAlso Cred.ProtocolVersion <> 3 Then
                SNMP_RES.OID = StorageIndexStr
                SNMP_RES.StatusText = "QNAP Storage : SNMP Version 2 or 3 Should be used instead of SNMP Version 1"
                SNMP_RES.Status = False
                Return SNMP_RES
            End If
            Dim SNMP_Data_Value_List As New List(Of SNMP_Data_Value)
            Dim SNMP_Data_Value As SNMP_Data_Value

            'QNAP Storage AllocTotalUnit
            SNMP_Data_Value = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.4." & StorageIndexStr, SNMP_DataType.OctetString, Nothing)
            SNMP_Data_Value_List.Add(SNMP_Data_Value)

            'QNAP Storage UsedUnit
            SNMP_Data_Value = New SNMP_Data_Value("1.3.6.1.4.1.24681.1.2.17.1.5." & StorageIndexStr, SNMP_DataType.OctetString, Nothing)
            SNMP_Data_Value_List.Add(SNMP_Data_Value)

            ' Retries fills the argument that the other queries fill with a timeout value.
            Dim Retries = 10000
            Dim SNMP_DATA_RES = NetworkAgentService.NetworkAgent_SNMPgetArray(NetworkAgentID, ipaddress, SNMP_Data_Value_List, Cred, Retries)


            ' Only a Nothing reply counts as no data. An empty or partial reply still reports
            ' Status True, with 0 in the missing places.
            If Not IsNothing(SNMP_DATA_RES) Then

                Dim result_list As New ArrayList

                For Each SNMPRes As SNMP_Walk_Data In SNMP_DATA_RES
                    Dim OID = SNMPRes.OID

                    Select Case OID

                        Case "1.3.6.1.4.1.24681.1.2.17.1.4." & StorageIndexStr
                            'TOTAL QNAP 
                            snmp_alloctotalunit = QNAP_StorageValue(SNMPRes.Value.ToString)

                        Case "1.3.6.1.4.1.24681.1.2.17.1.5." & StorageIndexStr
                            'Utilise QNAP 
                            snmp_usedunit = QNAP_StorageValue(SNMPRes.Value.ToString)

                    End Select
                Next

                ' Example: total "2 TB" is 2,199,023,255,552 and used "500 GB" is 536,870,912,000,
                ' so the list holds 2,199,023,255,552, then 1,662,152,343,552, then
                ' 536,870,912,000.
                result_list.Add(snmp_alloctotalunit)
                result_list.Add(snmp_alloctotalunit - snmp_usedunit)
                result_list.Add(snmp_usedunit)

                SNMP_RES.OID = StorageIndexStr

                SNMP_RES.Value = result_list
                SNMP_RES.StatusText = "OK"
                SNMP_RES.Status = True
                Return SNMP_RES
            Else
                SNMP_RES.OID = StorageIndexStr
                SNMP_RES.StatusText = "No data"
                SNMP_RES.Status = False
                Return SNMP_RES
            End If
        Catch ex As Exception
            ' Every exit sets OID to the storage index, so a caller can tie any failure to the
            ' index it concerns.
            SNMP_RES.OID = StorageIndexStr
            SNMP_RES.StatusText = "Error in getQNAPHostRessourcesStorageUsed " & ex.Message
            SNMP_RES.Status = False
            Return SNMP_RES
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Parses "&lt;number&gt; &lt;unit&gt;" with 1024-based units. Example: "1.5 TB" becomes 1.5 *
    ''' 1,099,511,627,776 = 1,649,267,441,664. An unknown unit gives 0. A value without a space
    ''' throws on sizeParts(1) and also gives 0.
    ''' </summary>
    Public Function QNAP_StorageValue(StorageVal As String) As Long
        Dim result As Long = 0

        Try
            ' Same decimal separator swap as the processor query, here for the Decimal conversion.
            StorageVal = StorageVal.Replace(".", Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)

            ' Split cuts at each single space and only the first two parts are read, so "1.5 TB"
            ' gives the number and "TB", and any further text is ignored.
            Dim sizeParts As String() = Split(StorageVal, " ")

            Dim unitStr = sizeParts(1)



            Select Case unitStr

                Case "TB"
                    ' The multiplication stays in Decimal, so fractional amounts are exact until
                    ' the final conversion to Int64 rounds to a whole byte.
                    result = CType(CType(sizeParts(0), Decimal) * 1024 * 1024 * 1024 * 1024, Int64)
                Case "GB"
                    result = CType(CType(sizeParts(0), Decimal) * 1024 * 1024 * 1024, Int64)
                Case "MB"
                    result = CType(CType(sizeParts(0), Decimal) * 1024 * 1024, Int64)
                Case "KB"
                    result = CType(CType(sizeParts(0), Decimal) * 1024, Int64)

            End Select

            Return result


        Catch ex As Exception
            ' Any failure, including a number the current culture cannot parse or a product too
            ' large for Int64, returns 0 rather than an error.
            Return 0
        End Try

    End Function


End Module
