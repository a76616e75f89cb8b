''' <summary>
''' Reads a device's entity physical table through a network agent and turns the flat SNMP walk into
''' a list of row objects keyed by the last OID arc. It also offers three single-value reads that
''' each pass one fixed OID to a shared helper. NetworkAgent_getCiscoEntityTable checks that the
''' agent exists, requests a GetBulk walk under 1.3.6.1.2.1.47.1.1.1 and hands the walk to
''' WalkToCiscoEntityTable. That parser depends on order: columns 1 and 2 add entries, and columns 3
''' to 16 look up an entry that is already in the list by its index. Failures come back as Nothing
''' for the table and as 0 for the single-value reads, not as exceptions.
''' </summary>
Module NetworkAgent_Cisco_Entity

    ''' <summary>
    ''' Returns Nothing in three cases: when NetworkAgentid is null or empty, when any step throws,
    ''' or when the agent is unknown, because control then falls off the end of a function with a
    ''' reference return type. Otherwise it returns the parsed list, which may be empty if the walk
    ''' returned no rows.
    ''' </summary>
    Public Function NetworkAgent_getCiscoEntityTable(ByVal NetworkAgentid As String, ByVal ip As String, ByVal Cred As PelbeVel.DeviceCredential) As List(Of PelbeVel.SNMP_CiscoEntityPhysical)
        Dim SNMPWalkCollection As New List(Of PelbeVel.SNMP_Walk_Data)
        Try
            If String.IsNullOrEmpty(NetworkAgentid) = True Then Return Nothing
            ' The existence check runs before the walk so that the walk is only sent through an
            ' agent NetworkAgentService reports as present.
            If NetworkAgentService.NetworkAgentExist(NetworkAgentid) = True Then
                ' The walk uses the timeout stored in the credential. A Nothing Cred therefore
                ' throws at this line, and the Catch turns that into a Nothing result.
                SNMPWalkCollection = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentid, ip, "1.3.6.1.2.1.47.1.1.1", Cred, Cred.Timeout, PelbeVel.SNMPWalkMethod.GetBulk)
                Return WalkToCiscoEntityTable(SNMPWalkCollection)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' Only this local reference is cleared. The list has already been handed to the parser
            ' and returned to the caller.
            SNMPWalkCollection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the result in a single pass over the walk. A Nothing walk yields Nothing, because the
    ''' function ends without a Return. Any exception inside the loop discards all rows parsed so
    ''' far and also yields Nothing.
    ''' </summary>
    Private Function WalkToCiscoEntityTable(ByVal WalkCollection As List(Of PelbeVel.SNMP_Walk_Data)) As List(Of PelbeVel.SNMP_CiscoEntityPhysical)
        Try

            Dim CiscoEntityPhysicalTableCollection As New List(Of PelbeVel.SNMP_CiscoEntityPhysical)
            If Not IsNothing(WalkCollection) Then
                For Each oItem As PelbeVel.SNMP_Walk_Data In WalkCollection
                    ' OIDs may arrive with a leading dot. For example,
                    ' ".1.3.6.1.2.1.47.1.1.1.1.2.5" becomes "1.3.6.1.2.1.47.1.1.1.1.2.5", so the
                    ' prefix tests below can match.
                    If oItem.OID.StartsWith(".") = True Then
                        oItem.OID = Right(oItem.OID, oItem.OID.Length - 1)
                    End If
                    Dim oitemArray() As String = Split(oItem.OID, ".")
                    ' The row index is the last dotted arc, converted from text to Integer. For
                    ' "1.3.6.1.2.1.47.1.1.1.1.7.1001" the index is 1001. A non-numeric last arc
                    ' throws and ends the whole parse with Nothing.
                    Dim Index As Integer = oitemArray(oitemArray.Length - 1)
                    ' Select Case True runs the first case whose test is True. Each prefix ends
                    ' with a dot, so column 1 ("...1.1.1.") does not also match column 10 to 16
                    ' ("...1.1.10." and so on).
                    Select Case True
                        ' Column 1 is the first source of entries. Every index seen here gets a
                        ' new object, which later columns fill in.
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.1.")
                            Dim SNMP_CiscoEntityPhysical As New PelbeVel.SNMP_CiscoEntityPhysical
                            SNMP_CiscoEntityPhysical.Index = Index
                            ' The column value is converted with CInt, so a non-numeric value
                            ' throws and the whole table comes back as Nothing.
                            SNMP_CiscoEntityPhysical.entPhysicalIndex = CInt(oItem.Value)
                            CiscoEntityPhysicalTableCollection.Add(SNMP_CiscoEntityPhysical)
                        ' Column 2 adds a second, separate object for each index rather than
                        ' updating the one from column 1. When both columns are present, the list
                        ' holds two objects per index: one carrying entPhysicalIndex and one
                        ' carrying entPhysicalDescr.
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.2.")
                            Dim SNMP_CiscoEntityPhysical As New PelbeVel.SNMP_CiscoEntityPhysical
                            SNMP_CiscoEntityPhysical.Index = Index
                            SNMP_CiscoEntityPhysical.entPhysicalDescr = oItem.Value.ToString
                            CiscoEntityPhysicalTableCollection.Add(SNMP_CiscoEntityPhysical)
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.3.")
                            ' Despite its name, this local holds the row index taken from the last
                            ' OID arc, not the column's value. The other columns' locals below
                            ' follow the same pattern.
                            Dim entPhysicalVendorType As Int64 = oitemArray(oitemArray.Length - 1)
                            ' List.Find returns the first element whose Index matches. When column
                            ' 1 was walked, that is the column-1 object, so columns 3 to 16 fill
                            ' that object. If no entry with this index exists yet, Find returns
                            ' Nothing, the assignment throws, and the whole result becomes
                            ' Nothing.
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalVendorType
                                                                                                                          End Function)
                            ' This column and the other text columns are stored through ToString,
                            ' so numeric and string values are both kept as their text form.
                            SNMP_CiscoEntityPhysical.entPhysicalVendorType = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.4.")
                            Dim entPhysicalContainedIn As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalContainedIn
                                                                                                                          End Function)
                            ' A non-numeric value throws at CInt, which discards the parsed table.
                            SNMP_CiscoEntityPhysical.entPhysicalContainedIn = CInt(oItem.Value)
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.5.")
                            Dim entPhysicalClass As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalClass
                                                                                                                          End Function)
                            ' The value is converted to text and then to Integer, so it must be
                            ' numeric text within Integer range.
                            SNMP_CiscoEntityPhysical.entPhysicalClass = CInt(oItem.Value.ToString)
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.6.")
                            Dim entPhysicalParentRelPos As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalParentRelPos
                                                                                                                          End Function)
                            ' Like column 4, the value must convert to Integer or the parse ends
                            ' with Nothing.
                            SNMP_CiscoEntityPhysical.entPhysicalParentRelPos = CInt(oItem.Value)
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.7.")
                            Dim entPhysicalName As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalName
                                                                                                                          End Function)
                            ' The name column updates the entry found for this index, which
                            ' depends on column 1 or 2 having added it earlier in the walk.
                            SNMP_CiscoEntityPhysical.entPhysicalName = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.8.")
                            Dim entPhysicalHardwareRev As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalHardwareRev
                                                                                                                          End Function)
                            SNMP_CiscoEntityPhysical.entPhysicalHardwareRev = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.9.")
                            Dim entPhysicalFirmwareRev As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalFirmwareRev
                                                                                                                          End Function)
                            SNMP_CiscoEntityPhysical.entPhysicalFirmwareRev = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.10.")
                            Dim entPhysicalSoftwareRev As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalSoftwareRev
                                                                                                                          End Function)
                            SNMP_CiscoEntityPhysical.entPhysicalSoftwareRev = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.11.")
                            Dim entPhysicalSerialNum As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalSerialNum
                                                                                                                          End Function)
                            ' The serial number is kept as text, so leading zeros in a string
                            ' value are preserved.
                            SNMP_CiscoEntityPhysical.entPhysicalSerialNum = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.12.")
                            Dim entPhysicalMfgName As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal ph As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              ' The lambda parameter is named ph here instead of
                                                                                                                              ' p, but the match is the same: the first entry with
                                                                                                                              ' this index.
                                                                                                                              Return ph.Index = entPhysicalMfgName
                                                                                                                          End Function)
                            SNMP_CiscoEntityPhysical.entPhysicalMfgName = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.13.")
                            Dim entPhysicalModelName As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalModelName
                                                                                                                          End Function)
                            SNMP_CiscoEntityPhysical.entPhysicalModelName = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.14.")
                            Dim entPhysicalAlias As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalAlias
                                                                                                                          End Function)
                            SNMP_CiscoEntityPhysical.entPhysicalAlias = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.15.")
                            Dim entPhysicalAssetID As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalAssetID
                                                                                                                          End Function)
                            SNMP_CiscoEntityPhysical.entPhysicalAssetID = oItem.Value.ToString
                        Case oItem.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.16.")
                            Dim entPhysicalFRU As Int64 = oitemArray(oitemArray.Length - 1)
                            Dim SNMP_CiscoEntityPhysical As PelbeVel.SNMP_CiscoEntityPhysical = CiscoEntityPhysicalTableCollection.Find(
                                                                                                                          Function(ByVal p As PelbeVel.SNMP_CiscoEntityPhysical)
                                                                                                                              Return p.Index = entPhysicalFRU
                                                                                                                          End Function)
                            ' Column 16 is the last column handled. Arcs outside columns 1 to 16
                            ' match no case and are skipped without error.
                            SNMP_CiscoEntityPhysical.entPhysicalFRU = CInt(oItem.Value)
                    End Select
                Next
                ' The Return sits inside the Nothing check, so only a non-Nothing walk reaches it.
                ' The list keeps the order in which entries were added.
                Return CiscoEntityPhysicalTableCollection
            End If
        Catch ex As Exception
            ' Any failure inside the loop discards all rows parsed so far and returns Nothing, not
            ' a partial table.
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Passes the agent, address and credential straight to the shared helper with a fixed scalar
    ''' OID ending in .0, and returns the helper's Int64 value unchanged.
    ''' </summary>
    Public Function getSNMPCiscoRunningLastSavedByNetworkAgent(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Int64
        Try
            Return NetworkAgent_SNMP_Generel.get_SNMPTimeTickByNetworkAgent(NetworkAgentID, IPAddress, Cred, "1.3.6.1.4.1.9.9.43.1.1.2.0")
        Catch ex As Exception
            ' Exit Try leaves the block without a Return, so the function yields the Int64 default
            ' of 0. An exception cannot be told apart from a genuine 0 value.
            Exit Try
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the read above, with the second-to-last arc set to 1 instead of
    ''' 2. On an exception it also returns 0.
    ''' </summary>
    Public Function getSNMPCiscoRunningLastChangedByNetworkAgent(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Int64
        Try
            Return NetworkAgent_SNMP_Generel.get_SNMPTimeTickByNetworkAgent(NetworkAgentID, IPAddress, Cred, "1.3.6.1.4.1.9.9.43.1.1.1.0")
        Catch ex As Exception
            Exit Try
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern again, with that arc set to 3. Only the OID differs between these
    ''' three reads.
    ''' </summary>
    Public Function getSNMPCiscoStartupLastChangedByNetworkAgent(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As PelbeVel.DeviceCredential) As Int64
        Try
            Return NetworkAgent_SNMP_Generel.get_SNMPTimeTickByNetworkAgent(NetworkAgentID, IPAddress, Cred, "1.3.6.1.4.1.9.9.43.1.1.3.0")
        Catch ex As Exception
            Exit Try
        End Try
    End Function


End Module
