''' <summary>
''' Collects a device's LLDP neighbour interfaces from its in-memory host object and upserts them
''' into the database, counting the outcomes into an ActionResult. The lookup goes from DeviceID to
''' device settings, then to the matching SyslogHost in the shared mHostObject table. That host's
''' getSNMPAllLLDPRemoteInterfaces supplies the rows.
''' </summary>
Module Inventory_SNMP_LLDP
    Function Collect_InventorySNMPLLDPFromDeviceByDeviceID(DeviceID As String) As PelbeVel.ActionResult
        Dim mActionResult As New PelbeVel.ActionResult
        Dim mDeviceSettings As PelbeVel.DeviceSettings
        Dim mComingLLDP_Interfaces As New List(Of PelbeVel.SNMP_LLDP_Interface)
        Dim mAdded As Integer = 0
        Dim mUpdated As Integer = 0
        Dim mAddFailed As Integer = 0
        Dim mUpdateFailed As Integer = 0
        Dim mDiscoverTime As Date = Date.Now

        Try
            If Not String.IsNullOrEmpty(DeviceID) Then
                mDeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(mDeviceSettings) Then

                    For Each sDictionaryEntry As DictionaryEntry In mHostObject
                        ' Every matching host overwrites the list, so if several entries share the
                        ' DeviceID, the last one scanned wins.
                        If CType(mHostObject(sDictionaryEntry.Value.ipaddress), SyslogHost).DeviceID = DeviceID Then
                            mComingLLDP_Interfaces = CType(mHostObject(sDictionaryEntry.Value.ipaddress), SyslogHost).getSNMPAllLLDPRemoteInterfaces()
                        End If
                    Next

                    ' The list starts as an empty List, so when no host matches it is still not
                    ' Nothing. In that case the loop does nothing and the result is a success with
                    ' all counts at 0. The "No Interfaces Collected" branch is reached only when
                    ' the host returns Nothing.
                    If Not IsNothing(mComingLLDP_Interfaces) Then

                        For Each mComingLLDP_Interface As PelbeVel.SNMP_LLDP_Interface In mComingLLDP_Interfaces
                            ' All rows from one run share the single time captured on entry.
                            mComingLLDP_Interface.discoverTime = mDiscoverTime

                            ' Rows are keyed by DeviceID, LocalIfIndex and RemoteLocalPortNum: a
                            ' new key is inserted, and an existing one is updated.
                            If Not ServerDBlog.CheckIfExist_LLDP_Interface(mComingLLDP_Interface.DeviceID, mComingLLDP_Interface.LocalIfIndex, mComingLLDP_Interface.RemoteLocalPortNum) Then
                                If Not ServerDBlog.Add_LLDP_Interface(mComingLLDP_Interface) Then
                                    mAddFailed += 1
                                Else
                                    mAdded += 1
                                End If
                            Else
                                If Not ServerDBlog.Update_LLDP_Interface(mComingLLDP_Interface) Then
                                    ' mUpdateFailed counts failed updates.
                                    mUpdateFailed += 1
                                Else
                                    mUpdated += 1
                                End If
                            End If
                        Next
                        ' Status stays True even when every write fails, so failures show only in
                        ' the counts. For example, 3 new rows plus 2 known ones with one failed
                        ' update give [Success: 3] [Failed: 0] [Success Update 1] [Failed Update
                        ' 1].
                        mActionResult.Status = True
                        mActionResult.StatusText = "LLDP Inventory [Success: " & mAdded & "] [Failed: " & mAddFailed & "] [Success Update " & mUpdated & "] [Failed Update " & mUpdateFailed & "]"
                    Else
                        mActionResult.Status = True
                        mActionResult.StatusText = "LLDP Inventory No Interfaces Collected!"
                    End If


                Else
                    mActionResult.Status = False
                    mActionResult.StatusText = "Could Not find Device Settings for DeviceID " & DeviceID

                End If
            Else
                mActionResult.Status = False
                mActionResult.StatusText = "Can't run LLDP_Interface Inventory, No Valid DeviceID found"

            End If
            Return mActionResult
        Catch ex As Exception
            mActionResult.Status = False
            mActionResult.StatusText = "Failed Collect_InventorySNMPLLDPFromDeviceByDeviceID " & ex.Message.ToString()
            Return mActionResult
        End Try

    End Function

End Module
