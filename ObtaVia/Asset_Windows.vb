' Collects hardware, software and routing inventory from a Windows device by WMI and stores it
' through ServerDBlog. Each query function loads the device's settings, sends its WMI query either
' through AgentService when the agent is enabled or through the SyslogHost in mHostObject whose
' DeviceID matches, and turns the rows of the first result table into asset objects. Each database
' function calls one query function, then checks each item for an existing row and adds or updates
' it. Query functions hand back Nothing on failure, and the database functions turn that into
' False.
Imports PelbeVel

Module Asset_Windows

#Region "Database Functions"

    ''' <summary>
    ''' Stores a single computer-system row per device, since the existence check uses DeviceID
    ''' alone. Returns True only when ServerDBlog reports that the add or update succeeded. A
    ''' Nothing from the query, a False from ServerDBlog or any exception all give False.
    ''' </summary>
    Public Function Asset_WindowsComputerSystemDatabase(ByVal DeviceID As String) As Boolean
        Dim _asset_hw_computersystem As Asset_HW_ComputerSystem
        Try

            _asset_hw_computersystem = Asset_getWindowsComputerSystem(DeviceID)
            If Not IsNothing(_asset_hw_computersystem) Then
                ' The existence check decides between add and update, so a device is inserted on
                ' its first run and overwritten on every later run.
                If Not ServerDBlog.CheckIfExist_Asset_HW_Computersytem(DeviceID) Then
                    If ServerDBlog.Add_Asset_HW_ComputerSystem(_asset_hw_computersystem) Then
                        Return True
                    End If
                Else
                    If ServerDBlog.Update_Asset_HW_ComputerSystem(_asset_hw_computersystem) Then
                        Return True
                    End If
                End If
            End If
            ' Reached when the query returned Nothing or when the add or update call reported
            ' False.
            Return False
        Catch ex As Exception
            Return False
        Finally
            ' The Finally block runs after the return value is already fixed, so clearing the
            ' local here does not change what the caller gets.
            _asset_hw_computersystem = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Logical disks are keyed by DeviceID plus the disk Name, such as "C:". The result of each add
    ''' or update call is ignored. The function returns True as soon as the list was obtained, even
    ''' if every write reported False. An empty list also gives True, with nothing written. False
    ''' comes only from a Nothing list or an exception.
    ''' </summary>
    Public Function Asset_WindowsLogicalDiskDatabase(ByVal DeviceID As String) As Boolean
        Dim _asset_hw_logicaldisk As List(Of Asset_HW_LogicalDisk)
        Try
            _asset_hw_logicaldisk = Asset_getWindowsLogicalDisk(DeviceID)
            If Not IsNothing(_asset_hw_logicaldisk) Then
                For Each _diskitm As Asset_HW_LogicalDisk In _asset_hw_logicaldisk
                    ' An exception partway through the loop returns False. Disks already written
                    ' before it are not undone by this code.
                    If Not ServerDBlog.CheckIfExist_Asset_HW_LogicalDisk(DeviceID, _diskitm.Name) Then
                        'ADD
                        If ServerDBlog.Add_Asset_HW_LogicalDisk(_diskitm) Then

                        End If
                    Else
                        'UPDATE
                        If ServerDBlog.Update_Asset_HW_LogicalDisk(_diskitm) Then

                        End If
                    End If
                Next
                ' True means the query succeeded, not that each disk was stored.
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _asset_hw_logicaldisk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Physical disks are keyed by DeviceID plus the trimmed name the query produces, such as
    ''' "PHYSICALDRIVE0". Any change to the prefix stripping in the query changes which stored rows
    ''' match. Write results are ignored, as with logical disks.
    ''' </summary>
    Public Function Asset_WindowsPhysicalDiskDatabase(ByVal DeviceID As String) As Boolean
        Dim _asset_hw_physicaldisk As List(Of Asset_HW_PhysicalDisk)
        Try
            _asset_hw_physicaldisk = Asset_getWindowsPhysicalDisk(DeviceID)
            If Not IsNothing(_asset_hw_physicaldisk) Then
                For Each _diskitm As Asset_HW_PhysicalDisk In _asset_hw_physicaldisk
                    ' Existing rows are found by the stripped name, so the same drive maps to the
                    ' same row on every run.
                    If Not ServerDBlog.CheckIfExist_Asset_HW_PhysicalDisk(DeviceID, _diskitm.Name) Then
                        'ADD
                        If ServerDBlog.Add_Asset_HW_PhysicalDisk(_diskitm) Then

                        End If
                    Else
                        'UPDATE
                        If ServerDBlog.Update_Asset_HW_PhysicalDisk(_diskitm) Then

                        End If
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _asset_hw_physicaldisk = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Processors are keyed by the Name field, which the query fills from the WMI DeviceID column,
    ''' for example "CPU0", not from the processor's descriptive name.
    ''' </summary>
    Public Function Asset_WindowsProcessorskDatabase(ByVal DeviceID As String) As Boolean
        Dim _asset_hw_processor As List(Of Asset_HW_Processor)
        Try
            ' The query drops the whole list if any row has a null clock speed, and then this
            ' function returns False with nothing written.
            _asset_hw_processor = Asset_getWindowsProcessors(DeviceID)
            If Not IsNothing(_asset_hw_processor) Then
                For Each _processoritm As Asset_HW_Processor In _asset_hw_processor
                    If Not ServerDBlog.CheckIfExist_Asset_HW_Processor(DeviceID, _processoritm.Name) Then
                        'ADD
                        If ServerDBlog.Add_Asset_HW_Processor(_processoritm) Then

                        End If
                    Else
                        'UPDATE
                        If ServerDBlog.Update_Asset_HW_Processor(_processoritm) Then

                        End If
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _asset_hw_processor = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Feature roles are matched on RoleName and RoleID together, so two rows with the same name
    ''' but different IDs are stored separately.
    ''' </summary>
    Public Function Asset_WindowsFeatureRolesDatabase(ByVal DeviceID As String) As Boolean
        Dim _asset_sw_featureroles As List(Of Asset_SW_FeatureRole)
        Try
            ' Every failure path of this query function, including its empty catch, ends without a
            ' value, so a failed query arrives here as Nothing.
            _asset_sw_featureroles = Asset_getWindowsServerFeatureRoles(DeviceID)
            If Not IsNothing(_asset_sw_featureroles) Then
                For Each _featureroleitm As Asset_SW_FeatureRole In _asset_sw_featureroles
                    If Not ServerDBlog.CheckIfExist_Asset_SW_FeatureRole(DeviceID, _featureroleitm.RoleName, _featureroleitm.RoleID) Then
                        'ADD
                        If ServerDBlog.Add_Asset_SW_FeatureRole(_featureroleitm) Then

                        End If
                    Else
                        'UPDATE
                        If ServerDBlog.Update_Asset_SW_FeatureRole(_featureroleitm) Then

                        End If
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _asset_sw_featureroles = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Services are keyed by the short service Name, not the display name. A renamed display name
    ''' therefore updates the existing row.
    ''' </summary>
    Public Function Asset_WindowsServicesDatabase(ByVal DeviceID As String) As Boolean
        Dim _asset_sw_windowsservices As List(Of Asset_SW_WindowsServices)
        Try
            _asset_sw_windowsservices = Asset_getWindowsServicesByDeviceID(DeviceID)
            If Not IsNothing(_asset_sw_windowsservices) Then
                For Each _winserviceitm As Asset_SW_WindowsServices In _asset_sw_windowsservices
                    ' Each service that is found gets its full record rewritten, including State
                    ' and StartMode, so repeated runs keep the current state.
                    If Not ServerDBlog.CheckIfExist_Asset_SW_WindowsService(DeviceID, _winserviceitm.Name) Then
                        'ADD
                        If ServerDBlog.Add_Asset_SW_WindowsServices(_winserviceitm) Then

                        End If
                    Else
                        'UPDATE
                        If ServerDBlog.Update_Asset_SW_WindowsServices(_winserviceitm) Then

                        End If
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _asset_sw_windowsservices = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Routes are insert-only. A route matching an existing destination, netmask and gateway is
    ''' left as is, so a changed metric is not written. A route that has vanished from the device
    ''' stays stored.
    ''' </summary>
    Public Function Asset_WindowsIpv4RoutesDatabase(ByVal DeviceID As String) As Boolean
        Dim _asset_net_ipv4routes As List(Of Asset_NET_RouteIPv4)
        Try
            _asset_net_ipv4routes = Asset_getWindowsIPv4Routes(DeviceID)
            If Not IsNothing(_asset_net_ipv4routes) Then
                For Each _asset_net_ipv4routeitm As Asset_NET_RouteIPv4 In _asset_net_ipv4routes
                    ' The match uses the INET_ATON forms of the addresses, so stored values must
                    ' be in that same form.
                    If Not ServerDBlog.CheckIfExist_Asset_NET_IPv4Routes(DeviceID, _asset_net_ipv4routeitm.Destination, _asset_net_ipv4routeitm.Netmask, _asset_net_ipv4routeitm.Gateway) Then
                        'ADD
                        If ServerDBlog.Add_Asset_NET_IPv4Routes(_asset_net_ipv4routeitm) Then

                        End If
                    Else
                    End If
                Next
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            _asset_net_ipv4routes = Nothing
        End Try
    End Function


#End Region

#Region "Querries"

    ''' <summary>
    ''' Returns one computer-system object built from the first row. It returns Nothing when
    ''' DeviceID is empty, when the settings are missing, when no result comes back, or on any
    ''' exception.
    ''' </summary>
    Public Function Asset_getWindowsComputerSystem(ByVal deviceID As String) As Asset_HW_ComputerSystem
        Dim _ResultSet As DataSet
        Dim _DeviceSettings As DeviceSettings
        Try
            If Not String.IsNullOrEmpty(deviceID) Then
                _DeviceSettings = getDeviceSettingsByDeviceID(deviceID)
                If Not IsNothing(_DeviceSettings) Then
                    ' The agent flag picks the transport. Both branches send the same WQL text, so
                    ' the columns that come back do not depend on the path taken.
                    If _DeviceSettings.AgentEnabled Then
                        _ResultSet = AgentService.AgentServiceWMIQuery(_DeviceSettings.DeviceID, _DeviceSettings.IPAddress, "select Name, Domain, Manufacturer, Model, TotalPhysicalMemory, DomainRole from win32_ComputerSystem")
                    Else
                        ' The non-agent path walks every mHostObject entry, reads its value's
                        ' ipaddress late-bound, and indexes mHostObject again with it to reach the
                        ' SyslogHost. If none matches, _ResultSet stays Nothing and the function
                        ' returns Nothing. If several match, the last one queried wins.
                        For Each s As DictionaryEntry In mHostObject
                            If CType(mHostObject(s.Value.ipaddress), SyslogHost).DeviceID = deviceID Then
                                _ResultSet = CType(mHostObject(s.Value.ipaddress), SyslogHost).WMIQuery("select Name, Domain, Manufacturer, Model, TotalPhysicalMemory, DomainRole from win32_ComputerSystem")
                            End If
                        Next
                    End If

                    If Not IsNothing(_ResultSet) Then
                        ' Indexing Tables(0) on a DataSet with no tables throws instead of giving
                        ' Nothing, so that case ends in the catch. Rows(0) on an empty table
                        ' throws the same way.
                        If Not IsNothing(_ResultSet.Tables(0)) Then
                            Dim RowItm As DataRow = _ResultSet.Tables(0).Rows(0)
                            If Not IsNothing(RowItm) Then
                                ' Writes the first five columns by position to the console. A
                                ' table with fewer than five columns throws here, and the catch
                                ' returns Nothing before any object is built.
                                Console.WriteLine(RowItm(0).ToString & " " & RowItm(1).ToString & " " & RowItm(2).ToString & " " & RowItm(3).ToString & " " & RowItm(4).ToString)
                                Dim _asset_hw_computersystem As New Asset_HW_ComputerSystem
                                _asset_hw_computersystem.deviceID = deviceID
                                _asset_hw_computersystem.Name = RowItm("name").ToString
                                _asset_hw_computersystem.Domain = RowItm("domain").ToString
                                ' The memory value is assigned straight from the row, with no
                                ' DBNull check, unlike the text fields that use ToString.
                                _asset_hw_computersystem.PhysicalMemory = RowItm("totalphysicalmemory")
                                _asset_hw_computersystem.Model = RowItm("model").ToString
                                _asset_hw_computersystem.Manufacturer = RowItm("manufacturer").ToString
                                ' Turns the numeric role code, read as text, into a label. For
                                ' example "3" becomes "Member Server". Any value outside 0 to 5
                                ' leaves DomainRole at its default.
                                Select Case RowItm("domainrole").ToString
                                    Case "0"
                                        _asset_hw_computersystem.DomainRole = "Standalone Workstation"
                                    Case "1"
                                        _asset_hw_computersystem.DomainRole = "Member Workstation"
                                    Case "2"
                                        _asset_hw_computersystem.DomainRole = "Standalone Server"
                                    Case "3"
                                        _asset_hw_computersystem.DomainRole = "Member Server"
                                    Case "4"
                                        _asset_hw_computersystem.DomainRole = "Backup Domain Controller"
                                    Case "5"
                                        _asset_hw_computersystem.DomainRole = "Primary Domain Controller"
                                End Select
                                Return _asset_hw_computersystem
                            Else
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            _ResultSet = Nothing
            _DeviceSettings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds one disk object per row. An empty table gives an empty list, not Nothing, and the
    ''' caller then returns True with no writes.
    ''' </summary>
    Public Function Asset_getWindowsLogicalDisk(ByVal DeviceID As String) As List(Of Asset_HW_LogicalDisk)
        Dim _ResultSet As DataSet
        Dim _list As New List(Of Asset_HW_LogicalDisk)
        Dim _DeviceSettings As DeviceSettings
        Try
            If Not String.IsNullOrEmpty(DeviceID) Then
                _DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(_DeviceSettings) Then
                    If _DeviceSettings.AgentEnabled Then
                        _ResultSet = AgentService.AgentServiceWMIQuery(_DeviceSettings.DeviceID, _DeviceSettings.IPAddress, "select Name, FreeSpace, size, FileSystem, VolumeSerialNumber, MediaType, VolumeName from win32_Logicaldisk")
                    Else
                        For Each s As DictionaryEntry In mHostObject
                            If CType(mHostObject(s.Value.ipaddress), SyslogHost).DeviceID = DeviceID Then
                                _ResultSet = CType(mHostObject(s.Value.ipaddress), SyslogHost).WMIQuery("select Name, FreeSpace, size, FileSystem, VolumeSerialNumber, MediaType, VolumeName from win32_Logicaldisk")
                            End If
                        Next
                    End If

                    If Not IsNothing(_ResultSet) Then
                        If Not IsNothing(_ResultSet.Tables(0)) Then
                            For Each RowItm As DataRow In _ResultSet.Tables(0).Rows
                                Dim _asset_hw_logicaldisk As New Asset_HW_LogicalDisk
                                _asset_hw_logicaldisk.deviceID = DeviceID
                                _asset_hw_logicaldisk.Name = RowItm("name").ToString
                                ' Each null column becomes 0 or an empty string, so drives with no
                                ' media or no file system still appear in the list instead of
                                ' failing the whole call.
                                If IsDBNull(RowItm("freespace")) Then
                                    _asset_hw_logicaldisk.FreeSpace = 0
                                Else
                                    _asset_hw_logicaldisk.FreeSpace = RowItm("freespace")
                                End If
                                If IsDBNull(RowItm("size")) Then
                                    _asset_hw_logicaldisk.Totalsize = 0
                                Else
                                    _asset_hw_logicaldisk.Totalsize = RowItm("size")
                                End If
                                If IsDBNull(RowItm("filesystem")) Then
                                    _asset_hw_logicaldisk.FileSystem = ""
                                Else
                                    _asset_hw_logicaldisk.FileSystem = RowItm("filesystem").ToString
                                End If
                                If IsDBNull(RowItm("volumeserialnumber")) Then
                                    _asset_hw_logicaldisk.SerialNumber = ""
                                Else
                                    _asset_hw_logicaldisk.SerialNumber = RowItm("volumeserialnumber").ToString
                                End If
                                If IsDBNull(RowItm("mediatype")) Then
                                    _asset_hw_logicaldisk.MediaType = 0
                                Else
                                    _asset_hw_logicaldisk.MediaType = RowItm("mediatype")
                                End If
                                If IsDBNull(RowItm("volumename")) Then
                                    _asset_hw_logicaldisk.Description = ""
                                Else
                                    _asset_hw_logicaldisk.Description = RowItm("volumename").ToString
                                End If
                                ' UsedSpace is set only when size is positive and free space is
                                ' not negative. For example, size 500000 and free 200000 give 300000.
                                ' A full disk, free 0, gets UsedSpace equal to its size. A disk
                                ' with no size such as an empty drive keeps the default UsedSpace.
                                If _asset_hw_logicaldisk.Totalsize > 0 And _asset_hw_logicaldisk.FreeSpace >= 0 Then
                                    _asset_hw_logicaldisk.UsedSpace = _asset_hw_logicaldisk.Totalsize - _asset_hw_logicaldisk.FreeSpace
                                End If
                                ' A disk is added only after every field is set. An exception in
                                ' any row discards the whole list through the catch.
                                _list.Add(_asset_hw_logicaldisk)
                            Next
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

            ' Reached only when every branch above succeeded and the loop finished.
            Return _list
        Catch ex As Exception
            Return Nothing
        Finally
            _DeviceSettings = Nothing
            _ResultSet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one object per row of win32_DiskDrive, with nulls in caption, size and serial number
    ''' replaced by empty or zero values.
    ''' </summary>
    Public Function Asset_getWindowsPhysicalDisk(ByVal DeviceID As String) As List(Of Asset_HW_PhysicalDisk)
        Dim _ResultSet As DataSet
        Dim _list As New List(Of Asset_HW_PhysicalDisk)
        Dim _DeviceSettings As DeviceSettings
        Try
            If Not String.IsNullOrEmpty(DeviceID) Then
                _DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(_DeviceSettings) Then
                    If _DeviceSettings.AgentEnabled Then
                        _ResultSet = AgentService.AgentServiceWMIQuery(_DeviceSettings.DeviceID, _DeviceSettings.IPAddress, "select Name, Size, Caption, SerialNumber from win32_DiskDrive")
                    Else
                        For Each s As DictionaryEntry In mHostObject
                            If CType(mHostObject(s.Value.ipaddress), SyslogHost).DeviceID = DeviceID Then
                                _ResultSet = CType(mHostObject(s.Value.ipaddress), SyslogHost).WMIQuery("select Name, Size, Caption, SerialNumber from win32_DiskDrive")
                            End If
                        Next
                    End If

                    If Not IsNothing(_ResultSet) Then
                        If Not IsNothing(_ResultSet.Tables(0)) Then
                            For Each RowItm As DataRow In _ResultSet.Tables(0).Rows
                                Dim _asset_hw_physicaldisk As New Asset_HW_PhysicalDisk
                                _asset_hw_physicaldisk.deviceID = DeviceID
                                ' ToString on a DBNull name gives an empty string, so a drive with
                                ' no name still produces an entry with an empty Name.
                                _asset_hw_physicaldisk.Name = RowItm("name").ToString
                                ' Strips the four-character Windows device path prefix. For
                                ' example "\\.\PHYSICALDRIVE0" becomes "PHYSICALDRIVE0". Names
                                ' without the prefix are kept unchanged.
                                If _asset_hw_physicaldisk.Name.StartsWith("\\.\") Then
                                    _asset_hw_physicaldisk.Name = _asset_hw_physicaldisk.Name.Remove(0, 4).ToString
                                End If
                                If IsDBNull(RowItm("caption")) Then
                                    _asset_hw_physicaldisk.Description = ""
                                Else
                                    _asset_hw_physicaldisk.Description = RowItm("caption").ToString
                                End If
                                If IsDBNull(RowItm("size")) Then
                                    _asset_hw_physicaldisk.Size = 0
                                Else
                                    _asset_hw_physicaldisk.Size = RowItm("size")
                                End If
                                If IsDBNull(RowItm("serialnumber")) Then
                                    _asset_hw_physicaldisk.SerialNumber = ""
                                Else
                                    _asset_hw_physicaldisk.SerialNumber = RowItm("serialnumber").ToString
                                End If
                                _list.Add(_asset_hw_physicaldisk)
                            Next
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

            Return _list
        Catch ex As Exception
            Return Nothing
        Finally
            _DeviceSettings = Nothing
            _ResultSet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one processor object per row of win32_Processor, or Nothing on any failure,
    ''' including a null clock speed.
    ''' </summary>
    Public Function Asset_getWindowsProcessors(ByVal DeviceID As String) As List(Of Asset_HW_Processor)
        Dim _ResultSet As DataSet
        Dim _list As New List(Of Asset_HW_Processor)
        Dim _DeviceSettings As DeviceSettings
        Try
            If Not String.IsNullOrEmpty(DeviceID) Then
                _DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(_DeviceSettings) Then
                    If _DeviceSettings.AgentEnabled Then
                        _ResultSet = AgentService.AgentServiceWMIQuery(_DeviceSettings.DeviceID, _DeviceSettings.IPAddress, "select DeviceID, Name, DataWidth, NumberOfCores, MaxclockSpeed from win32_Processor")
                    Else
                        For Each s As DictionaryEntry In mHostObject
                            If CType(mHostObject(s.Value.ipaddress), SyslogHost).DeviceID = DeviceID Then
                                _ResultSet = CType(mHostObject(s.Value.ipaddress), SyslogHost).WMIQuery("select DeviceID, Name, DataWidth, NumberOfCores, MaxclockSpeed from win32_Processor")
                            End If
                        Next
                    End If

                    If Not IsNothing(_ResultSet) Then
                        If Not IsNothing(_ResultSet.Tables(0)) Then
                            ' Writes the column names to the console, separated by tabs, with no
                            ' closing newline. This output has no effect on the result.
                            For Each _col As DataColumn In _ResultSet.Tables(0).Columns
                                Console.Write(_col.ColumnName.ToString & vbTab)
                            Next
                            For Each _row As DataRow In _ResultSet.Tables(0).Rows
                                Dim _asset_hw_processor As New Asset_HW_Processor
                                _asset_hw_processor.deviceID = DeviceID
                                ' The WMI DeviceID value, such as "CPU0", goes into Name, and the
                                ' descriptive WMI Name goes into Description. The database
                                ' functions match on this Name.
                                _asset_hw_processor.Name = _row("deviceid").ToString
                                _asset_hw_processor.Description = _row("name").ToString
                                ' A null data width or core count becomes 0. The clock speed
                                ' column has no DBNull check. A null there throws, and the catch
                                ' discards the whole list.
                                _asset_hw_processor.DataWidth = If(IsDBNull(_row("datawidth")), 0, _row("datawidth"))
                                _asset_hw_processor.Cores = If(IsDBNull(_row("numberofcores")), 0, _row("numberofcores"))
                                _asset_hw_processor.ClockSpeed = _row("maxclockspeed")
                                _list.Add(_asset_hw_processor)
                            Next
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

            Return _list
        Catch ex As Exception
            Return Nothing
        Finally
            _DeviceSettings = Nothing
            _ResultSet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other query functions, the failure paths here have no explicit Return, and the
    ''' catch is empty. The function then ends and returns Nothing, the default for a reference
    ''' type, so callers see the same result as elsewhere.
    ''' </summary>
    Public Function Asset_getWindowsServerFeatureRoles(ByVal DeviceID As String) As List(Of Asset_SW_FeatureRole)
        Dim _ResultSet As DataSet
        Dim _list As New List(Of Asset_SW_FeatureRole)
        Dim _DeviceSettings As DeviceSettings
        Try
            If Not String.IsNullOrEmpty(DeviceID) Then
                _DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(_DeviceSettings) Then
                    If _DeviceSettings.AgentEnabled Then
                        _ResultSet = AgentService.AgentServiceWMIQuery(_DeviceSettings.DeviceID, _DeviceSettings.IPAddress, "select Name, ID, ParentID from win32_ServerFeature")
                    Else
                        For Each s As DictionaryEntry In mHostObject
                            If CType(mHostObject(s.Value.ipaddress), SyslogHost).DeviceID = DeviceID Then
                                _ResultSet = CType(mHostObject(s.Value.ipaddress), SyslogHost).WMIQuery("select Name, ID, ParentID from win32_ServerFeature")
                            End If
                        Next
                    End If

                    If Not IsNothing(_ResultSet) Then
                        If Not IsNothing(_ResultSet.Tables(0)) Then
                            For Each _col As DataColumn In _ResultSet.Tables(0).Columns
                                Console.Write(_col.ColumnName.ToString & vbTab)
                            Next
                            For Each _row As DataRow In _ResultSet.Tables(0).Rows
                                Dim _Asset_sw_featurerole As New Asset_SW_FeatureRole
                                _Asset_sw_featurerole.DeviceID = DeviceID
                                _Asset_sw_featurerole.RoleName = _row("name").ToString
                                ' RoleID and ParentRoleID are taken straight from the row with no
                                ' DBNull check. Any exception they raise lands in the empty catch,
                                ' and the call returns Nothing.
                                _Asset_sw_featurerole.RoleID = _row("id")
                                _Asset_sw_featurerole.ParentRoleID = _row("parentid")
                                _list.Add(_Asset_sw_featurerole)
                            Next
                            ' The list is returned only from inside the table check. An empty
                            ' table still returns an empty list.
                            Return _list
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        Finally
            _DeviceSettings = Nothing
            _ResultSet = Nothing
        End Try

    End Function


    ''' <summary>
    ''' Returns one service object per row of Win32_Service. Every failure path, including an
    ''' exception, falls through to the end and returns Nothing.
    ''' </summary>
    Public Function Asset_getWindowsServicesByDeviceID(ByVal DeviceID As String) As List(Of Asset_SW_WindowsServices)
        Dim _ResultSet As DataSet
        Dim _list As New List(Of Asset_SW_WindowsServices)
        Dim _DeviceSettings As DeviceSettings
        Try
            If Not String.IsNullOrEmpty(DeviceID) Then
                _DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(_DeviceSettings) Then
                    If _DeviceSettings.AgentEnabled Then
                        _ResultSet = AgentService.AgentServiceWMIQuery(_DeviceSettings.DeviceID, _DeviceSettings.IPAddress, "SELECT DisplayName, Name, StartMode, State, Description, StartName, PathName FROM Win32_Service")
                    Else
                        For Each s As DictionaryEntry In mHostObject
                            If CType(mHostObject(s.Value.ipaddress), SyslogHost).DeviceID = DeviceID Then
                                _ResultSet = CType(mHostObject(s.Value.ipaddress), SyslogHost).WMIQuery("SELECT DisplayName, Name, StartMode, State, Description, StartName, PathName FROM Win32_Service")
                            End If
                        Next
                    End If
                    If Not IsNothing(_ResultSet) Then
                        If Not IsNothing(_ResultSet.Tables(0)) Then
                            For Each _col As DataColumn In _ResultSet.Tables(0).Columns
                                Console.Write(_col.ColumnName.ToString & vbTab)
                            Next
                            For Each _row As DataRow In _ResultSet.Tables(0).Rows
                                Dim _asset_sw_windowsservices As New Asset_SW_WindowsServices
                                _asset_sw_windowsservices.DeviceID = DeviceID
                                _asset_sw_windowsservices.Name = _row("name").ToString
                                _asset_sw_windowsservices.DisplayName = _row("DisplayName").ToString
                                _asset_sw_windowsservices.Description = _row("Description").ToString
                                ' The IP address comes from the stored device settings, not from
                                ' WMI, so every service row carries the address used to reach the
                                ' device.
                                _asset_sw_windowsservices.IPAddress = _DeviceSettings.IPAddress
                                _asset_sw_windowsservices.Path = _row("PathName").ToString
                                _asset_sw_windowsservices.StartMode = _row("StartMode").ToString
                                _asset_sw_windowsservices.State = _row("State").ToString
                                ' StartName, the account the service runs under, is stored as
                                ' Username. A null becomes an empty string through ToString.
                                _asset_sw_windowsservices.Username = _row("StartName").ToString
                                _list.Add(_asset_sw_windowsservices)
                            Next
                            ' Returned only after all rows are mapped. An exception in any row
                            ' ends in the empty catch and returns Nothing instead.
                            Return _list
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        Finally
            _DeviceSettings = Nothing
            _ResultSet = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the persisted IPv4 routes with select *, then uses only the destination, mask, nexthop
    ''' and metric1 columns.
    ''' </summary>
    Public Function Asset_getWindowsIPv4Routes(ByVal DeviceID As String) As List(Of Asset_NET_RouteIPv4)
        Dim _ResultSet As DataSet
        Dim _list As New List(Of Asset_NET_RouteIPv4)
        Dim _DeviceSettings As DeviceSettings
        Try
            If Not String.IsNullOrEmpty(DeviceID) Then
                _DeviceSettings = getDeviceSettingsByDeviceID(DeviceID)
                If Not IsNothing(_DeviceSettings) Then
                    If _DeviceSettings.AgentEnabled Then
                        _ResultSet = AgentService.AgentServiceWMIQuery(_DeviceSettings.DeviceID, _DeviceSettings.IPAddress, "select * from Win32_IP4PersistedRouteTable")
                    Else
                        For Each s As DictionaryEntry In mHostObject
                            If CType(mHostObject(s.Value.ipaddress), SyslogHost).DeviceID = DeviceID Then
                                _ResultSet = CType(mHostObject(s.Value.ipaddress), SyslogHost).WMIQuery("select * from Win32_IP4PersistedRouteTable")
                            End If
                        Next
                    End If
                    If Not IsNothing(_ResultSet) Then
                        If Not IsNothing(_ResultSet.Tables(0)) Then
                            For Each RowItm As DataRow In _ResultSet.Tables(0).Rows
                                Dim _asset_net_route_ipv4 As New Asset_NET_RouteIPv4
                                _asset_net_route_ipv4.deviceID = DeviceID
                                ' Name keeps the dotted destination text for display. Destination,
                                ' Netmask and Gateway hold the INET_ATON forms that the database
                                ' function matches on.
                                _asset_net_route_ipv4.Name = RowItm("destination").ToString
                                _asset_net_route_ipv4.Destination = INET_ATON(RowItm("destination").ToString)
                                _asset_net_route_ipv4.Netmask = INET_ATON(RowItm("mask").ToString)
                                _asset_net_route_ipv4.Gateway = INET_ATON(RowItm("nexthop").ToString)
                                ' A null metric1 has no DBNull check here. An exception in any row
                                ' ends in the catch and discards the whole list.
                                _asset_net_route_ipv4.Metric = RowItm("metric1")
                                ' A Metric1 of -1 is stored as 1. For example -1 becomes 1, while
                                ' 10 stays 10.
                                If _asset_net_route_ipv4.Metric = -1 Then
                                    _asset_net_route_ipv4.Metric = 1
                                End If
                                _list.Add(_asset_net_route_ipv4)
                            Next
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
            Return _list
        Catch ex As Exception
            Return Nothing
        Finally
            _DeviceSettings = Nothing
            _ResultSet = Nothing
            ' Return _list has already captured the list before Finally runs, so clearing the
            ' local here still leaves the caller holding the full list.
            _list = Nothing
        End Try
    End Function

#End Region

End Module
