' Discovers memory, physical-disk, power-supply, fan, temperature and voltage entries over SNMP
' and turns each one into an active SNMP monitor configuration. Each kind of entry has its own
' chain of three functions. A NetworkAgent_Discover function checks the network agent and calls an
' SNMP_HW_Discover function. That function walks one table through
' NetworkAgentService.NetworkAgent_SNMPWalk with GetBulk and passes the rows to a WalkTo_HW
' parser. The parser first creates one asset object per value of the table's index column, then
' fills fields from the other columns by matching the last arc of each row's OID to that index.
' The functions share no module state, and they report failure at any step by returning Nothing
' instead of throwing.
Imports PelbeVel
Imports PelbeVel.ExtensionMethods
Imports NSSnmpInfo
Imports FGAlerter
Imports Newtonsoft.Json
Imports System.Threading
Imports ObtaVia.FGAssetMonitor
Imports System.Net
Imports ObtaVia.API.Client
Imports ObtaVia.API
Imports System.Windows.Forms
Imports FGReport

''' <summary>
''' Holds six parallel discovery chains that differ only in the walked subtree, the asset type, the
''' MonitorType and the mapping from columns to fields, so any change to the shared pattern (agent
''' check, timeout default, error handling) has to be repeated in every chain.
''' </summary>
Module NetworkAgent_DiscoverHostRessourcesHWDell
    'Host Resources
#Region "HostRessources Discover"
    'Host RessourceIDRAC
#Region "Host Ressource iDrac Memory"
    ''' <summary>
    ''' Returns one HW_Memory monitor configuration per memory entry found at IPAddress. There are
    ''' three distinct outcomes: an empty ArrayList when a non-empty NetworkAgentID names an agent
    ''' that does not exist; Nothing when the walk or parse gives Nothing or anything throws;
    ''' otherwise a filled list, which is empty when the walk returned no index rows.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWHDelliDracMem(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim ManagedNetworkDevices As ArrayList
        Dim MonSettingDiscovery As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim Data As List(Of Asset_HW_Memory)
        Try
            ManagedNetworkDevices = New ArrayList
            ' A Nothing or empty agent ID skips the existence check entirely, and the walk is
            ' still attempted with that ID.
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                If Not NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then Return ManagedNetworkDevices
            End If
            ' Data is Nothing whenever the walk function or its parser failed, which this function
            ' reports as Nothing below.
            Data = SNMP_HW_Discover_DelliDrac_Memory(NetworkAgentID, IPAddress, Cred)
            If Not IsNothing(Data) Then
                For Each DataValue In Data
                    MonSettingDiscovery = New SNMPMonitorConfiguration
                    MonSettingDiscovery.MonAgentType = MonitorAgentType.SNMPAgent
                    MonSettingDiscovery.MonType = MonitorType.HW_Memory
                    ' The OID property receives the entry's numeric row index rather than an OID
                    ' string, and Description takes the Name column, so an entry whose name row
                    ' never arrived leaves Description at whatever Nothing converts to.
                    MonSettingDiscovery.OID = DataValue.Index
                    MonSettingDiscovery.Description = DataValue.Name
                    MonSettingDiscovery.Active = True

                    ManagedNetworkDevices.Add(MonSettingDiscovery)

                Next
                ' The Finally block clears this local only after the return value has been taken,
                ' so the caller still receives the filled list.
                Return ManagedNetworkDevices
            Else

                ' Returning Nothing here, rather than an empty list, lets the caller tell a failed
                ' walk apart from a walk that found no entries.
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ManagedNetworkDevices = Nothing
            MonSettingDiscovery = Nothing
            SNMPValues = Nothing
            Data = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Walks the memory table through the network agent and parses the result. It returns Nothing
    ''' when the walk gives Nothing, when the walk throws, or when the parser fails.
    ''' </summary>
    Public Function SNMP_HW_Discover_DelliDrac_Memory(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_Memory)
        Dim SnmpWalkData As List(Of SNMP_Walk_Data)
        Try
            ' A zero Timeout on the credential is replaced by 10000 and stored in Cred.Timeout
            ' itself. That same value is then passed as the walk's own timeout argument.
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            ' GetBulk is the walk method for every table in this module. The root given here is
            ' the table entry, and the parser's prefixes extend it with a column number and
            ' further arcs.
            SnmpWalkData = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.1100.50.1", Cred, Cred.Timeout, SNMPWalkMethod.GetBulk)
            If Not IsNothing(SnmpWalkData) Then
                Return WalkTo_HW_DelliDrac_Memory(SnmpWalkData)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SnmpWalkData = Nothing
        End Try
        ' Reached when the walk returned Nothing, because the Try block only returns from inside
        ' its If.
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the memory list in two phases that depend on row order. Rows of the index column
    ''' (.2.1.) each create one Asset_HW_Memory whose Index is the row's value. Every other column
    ''' row is then attached to the entry whose Index equals the last arc of its OID. A column row
    ''' whose index has no entry yet makes Find return Nothing, the property assignment throws, and
    ''' the empty Catch makes the whole function return Nothing instead of a partial list. A Nothing
    ''' WalkData gives an empty list.
    ''' </summary>
    Public Function WalkTo_HW_DelliDrac_Memory(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_Memory)
        Dim assetMems As New List(Of Asset_HW_Memory)

        Try
            If Not IsNothing(WalkData) Then
                For Each wd In WalkData
                    Dim currentIndex As Long
                    Dim currMem As Asset_HW_Memory

                    ' Removes one leading dot by reassigning the item's OID, so that OIDs reported
                    ' as ".1.3.6..." match the dotless prefixes below.
                    If wd.OID.StartsWith(".") Then wd.OID = Microsoft.VisualBasic.Right(wd.OID, wd.OID.Length - 1)
                    ' Example: "1.3.6.1.4.1.674.10892.5.4.1100.50.1.8.1.3" splits into arcs whose
                    ' last element, "3", becomes the lookup index for a Name row.
                    Dim strArr() As String = Split(wd.OID, ".")

                    ' Select Case True runs only the first case whose prefix matches. Every prefix
                    ' ends with a dot, so a column such as .1. can never catch the rows of .10. or
                    ' .14. The lookups need the index column's rows to come before any other
                    ' column's rows, which the numeric arc order of an SNMP walk gives because
                    ' column 2 sorts before 5, 8, 10 and the rest.
                    Select Case True
                        ' Rows of this column match here and are dropped, because the empty case
                        ' stops them from reaching any later case.
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.1.1.")
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.2.1.") 'index
                            ' New entries come only from this column. The Index is taken from the
                            ' row's value through CInt, not from the OID, so the lookups below
                            ' assume that this value equals the last arc of the other columns'
                            ' OIDs. A repeated index value adds a second entry, and Find only ever
                            ' returns the first one.
                            currMem = New Asset_HW_Memory
                            currMem.Index = CInt(wd.Value)
                            assetMems.Add(currMem)
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.8.1.")
                            ' The last arc is a string and is converted implicitly to Long. A
                            ' non-numeric arc throws, and the parse then ends with Nothing.
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Memory = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Name = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.10.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Memory = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.BankLocation = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.14.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Memory = assetMems.Find(Function(p) p.Index = currentIndex)
                            ' Size, Speed and Status take the raw walk value and rely on implicit
                            ' conversion to the property's type, while the text columns call
                            ' ToString first.
                            currMem_.Size = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.15.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Memory = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Speed = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.21.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Memory = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Manufacturer = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.22.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Memory = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Partnumber = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.23.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Memory = assetMems.Find(Function(p) p.Index = currentIndex)
                            ' CStr is used here where the neighbouring cases call ToString. For a
                            ' Nothing value, CStr gives Nothing, while ToString would throw.
                            currMem_.SerialNumber = CStr(wd.Value)
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.5.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Memory = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Status = wd.Value
                    End Select

                Next
                ' On success the list holds entries in the order their index rows arrived. Any
                ' field whose column row never came stays at its default value.
                Return assetMems
            Else
                Return assetMems
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region

    'Phys Disk
#Region "Host Ressource iDrac Disk"
    ''' <summary>
    ''' Same flow as the memory discovery, but it produces HW_PhysicalDisk monitor configurations
    ''' from the physical-disk parser. The empty-list, Nothing and filled-list outcomes follow the
    ''' same rules.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWHDelliDracDisk(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim ManagedNetworkDevices As ArrayList
        Dim MonSettingDiscovery As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim Data As List(Of Asset_HW_PhysicalDisk)
        Try
            ManagedNetworkDevices = New ArrayList
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                ' An unknown agent gives an empty list here rather than Nothing, so no walk is
                ' attempted.
                If Not NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then Return ManagedNetworkDevices
            End If
            Data = SNMP_HW_Discover_DelliDrac_Disk(NetworkAgentID, IPAddress, Cred)
            If Not IsNothing(Data) Then
                For Each DataValue In Data
                    MonSettingDiscovery = New SNMPMonitorConfiguration
                    MonSettingDiscovery.MonAgentType = MonitorAgentType.SNMPAgent
                    MonSettingDiscovery.MonType = MonitorType.HW_PhysicalDisk
                    ' The disk's row index, converted to the OID property's type, identifies the
                    ' entry, and Description comes from the disk's Name column.
                    MonSettingDiscovery.OID = DataValue.Index
                    MonSettingDiscovery.Description = DataValue.Name
                    MonSettingDiscovery.Active = True

                    ManagedNetworkDevices.Add(MonSettingDiscovery)

                Next
                Return ManagedNetworkDevices
            Else

                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ManagedNetworkDevices = Nothing
            MonSettingDiscovery = Nothing
            SNMPValues = Nothing
            Data = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Walks the physical-disk table with the shared timeout default and passes any non-Nothing
    ''' result to WalkTo_HW_DelliDrac_Disk.
    ''' </summary>
    Public Function SNMP_HW_Discover_DelliDrac_Disk(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_PhysicalDisk)
        Dim SnmpWalkData As List(Of SNMP_Walk_Data)
        Try
            ' Same zero-timeout rule as the memory walk: 0 becomes 10000 on Cred before the call.
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkData = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1", Cred, Cred.Timeout, SNMPWalkMethod.GetBulk)
            If Not IsNothing(SnmpWalkData) Then
                Return WalkTo_HW_DelliDrac_Disk(SnmpWalkData)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SnmpWalkData = Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same two-phase parse as the memory table, except that the column creating entries is .1.
    ''' rather than .2., and no column is skipped outright.
    ''' </summary>
    Public Function WalkTo_HW_DelliDrac_Disk(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_PhysicalDisk)
        Dim assetMems As New List(Of Asset_HW_PhysicalDisk)

        Try
            If Not IsNothing(WalkData) Then
                For Each wd In WalkData
                    Dim currentIndex As Long
                    Dim currDisk As Asset_HW_PhysicalDisk

                    If wd.OID.StartsWith(".") Then wd.OID = Microsoft.VisualBasic.Right(wd.OID, wd.OID.Length - 1)
                    Dim strArr() As String = Split(wd.OID, ".")

                    Select Case True
                        ' Column .1. sorts before every other column in a walk, so all disk
                        ' entries exist before the rows of .2. and later columns look them up.
                        ' Example: a value of 4 here creates an entry with Index 4, and a later
                        ' column-2 row whose OID ends in ".4" sets that entry's Name.
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.1.") 'index
                            currDisk = New Asset_HW_PhysicalDisk
                            currDisk.Index = CInt(wd.Value)
                            assetMems.Add(currDisk)
                        ' Each prefix ends with a dot, so column .2. cannot catch the rows of
                        ' .24., and column .54. gets its own rows wherever it sits in the Select.
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.2.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currDisk_ As Asset_HW_PhysicalDisk = assetMems.Find(Function(p) p.Index = currentIndex)
                            currDisk_.Name = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.3.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currDisk_ As Asset_HW_PhysicalDisk = assetMems.Find(Function(p) p.Index = currentIndex)
                            currDisk_.Manufacturer = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.6.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currDisk_ As Asset_HW_PhysicalDisk = assetMems.Find(Function(p) p.Index = currentIndex)
                            currDisk_.PartNumber = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.7.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currDisk_ As Asset_HW_PhysicalDisk = assetMems.Find(Function(p) p.Index = currentIndex)
                            ' ToString written without parentheses is the same call as ToString()
                            ' in Visual Basic.
                            currDisk_.SerialNumber = wd.Value.ToString
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.8.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currDisk_ As Asset_HW_PhysicalDisk = assetMems.Find(Function(p) p.Index = currentIndex)
                            currDisk_.Type = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.11.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currDisk_ As Asset_HW_PhysicalDisk = assetMems.Find(Function(p) p.Index = currentIndex)
                            ' Size receives the raw value through implicit conversion. A value
                            ' that cannot convert to the property's type throws, and the whole
                            ' parse then returns Nothing.
                            currDisk_.Size = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.54.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currDisk_ As Asset_HW_PhysicalDisk = assetMems.Find(Function(p) p.Index = currentIndex)
                            currDisk_.BayLocation = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.24.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currDisk_ As Asset_HW_PhysicalDisk = assetMems.Find(Function(p) p.Index = currentIndex)
                            ' A disk whose .24. row is missing keeps Status at the property's
                            ' default value.
                            currDisk_.Status = wd.Value
                    End Select

                Next
                ' This Return is reached only when every row was processed without an exception; a
                ' single failing row discards all the disks already parsed.
                Return assetMems
            Else
                Return assetMems
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region

    'PSU
#Region "Host Ressource iDrac PSU"
    ''' <summary>
    ''' Produces HW_PowerSupply monitor configurations. An unknown non-empty agent ID gives an empty
    ''' list, while a failed walk, a failed parse or any exception gives Nothing.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWHDelliDracPSU(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim ManagedNetworkDevices As ArrayList
        Dim MonSettingDiscovery As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim Data As List(Of Asset_HW_PowerSupply)
        Try
            ManagedNetworkDevices = New ArrayList
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                If Not NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then Return ManagedNetworkDevices
            End If
            Data = SNMP_HW_Discover_DelliDrac_PSU(NetworkAgentID, IPAddress, Cred)
            If Not IsNothing(Data) Then
                For Each DataValue In Data
                    MonSettingDiscovery = New SNMPMonitorConfiguration
                    MonSettingDiscovery.MonAgentType = MonitorAgentType.SNMPAgent
                    MonSettingDiscovery.MonType = MonitorType.HW_PowerSupply
                    ' As in the other chains, the row index from the index column becomes the
                    ' configuration's OID value.
                    MonSettingDiscovery.OID = DataValue.Index
                    MonSettingDiscovery.Description = DataValue.Name
                    MonSettingDiscovery.Active = True

                    ManagedNetworkDevices.Add(MonSettingDiscovery)

                Next
                Return ManagedNetworkDevices
            Else

                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ManagedNetworkDevices = Nothing
            MonSettingDiscovery = Nothing
            SNMPValues = Nothing
            Data = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Walks the power-supply table. Its root is one level above the column prefixes that the PSU
    ''' parser checks.
    ''' </summary>
    Public Function SNMP_HW_Discover_DelliDrac_PSU(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_PowerSupply)
        Dim SnmpWalkData As List(Of SNMP_Walk_Data)
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            ' The credential, carrying a Timeout that may have just been defaulted, is passed
            ' together with that timeout as a separate argument, so both carry the same value.
            SnmpWalkData = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.600.12.1", Cred, Cred.Timeout, SNMPWalkMethod.GetBulk)
            If Not IsNothing(SnmpWalkData) Then
                Return WalkTo_HW_DelliDrac_PSU(SnmpWalkData)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SnmpWalkData = Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Parses power-supply rows. Rows under .2.1. create entries, and rows under .15.1., .14.1.,
    ''' .6.1. and .5.1. fill Name, InputWatts, OutputWatts and Status on the entry whose Index
    ''' equals the OID's last arc.
    ''' </summary>
    Public Function WalkTo_HW_DelliDrac_PSU(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_PowerSupply)
        Dim assetMems As New List(Of Asset_HW_PowerSupply)

        Try
            If Not IsNothing(WalkData) Then
                For Each wd In WalkData
                    Dim currentIndex As Long
                    Dim currPSU As Asset_HW_PowerSupply

                    If wd.OID.StartsWith(".") Then wd.OID = Microsoft.VisualBasic.Right(wd.OID, wd.OID.Length - 1)
                    Dim strArr() As String = Split(wd.OID, ".")

                    Select Case True
                        ' Entries exist only for index values seen here. Walk order puts column 2
                        ' before 5, 6, 14 and 15, and the lookups below depend on that.
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.2.1.") 'index
                            currPSU = New Asset_HW_PowerSupply
                            currPSU.Index = CInt(wd.Value)
                            assetMems.Add(currPSU)
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.15.1.")
                            ' Worked case: the OID "1.3.6.1.4.1.674.10892.5.4.600.12.1.15.1.2"
                            ' gives a last element of "2", so currentIndex is 2 and the Name goes
                            ' to the entry created from an index value of 2.
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currPSU_ As Asset_HW_PowerSupply = assetMems.Find(Function(p) p.Index = currentIndex)
                            currPSU_.Name = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.14.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currPSU_ As Asset_HW_PowerSupply = assetMems.Find(Function(p) p.Index = currentIndex)
                            ' InputWatts and OutputWatts take the value with no explicit
                            ' conversion. Any conversion is implicit, and a mismatch throws into
                            ' the empty Catch.
                            currPSU_.InputWatts = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.6.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currPSU_ As Asset_HW_PowerSupply = assetMems.Find(Function(p) p.Index = currentIndex)
                            currPSU_.OutputWatts = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.12.1.5.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currPSU_ As Asset_HW_PowerSupply = assetMems.Find(Function(p) p.Index = currentIndex)
                            currPSU_.Status = wd.Value
                    End Select

                Next
                ' Entries with no matching rows for a field keep that field's default, so the watt
                ' properties can be unset while Name is filled.
                Return assetMems
            Else
                Return assetMems
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region

    'FAN
#Region "Host Ressource iDrac FAN"
    ''' <summary>
    ''' Produces HW_FAN monitor configurations from the fan table, with the same agent check and
    ''' result rules as the other discovery functions.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWHDelliDracFAN(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim ManagedNetworkDevices As ArrayList
        Dim MonSettingDiscovery As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim Data As List(Of Asset_HW_FAN)
        Try
            ManagedNetworkDevices = New ArrayList
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                If Not NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then Return ManagedNetworkDevices
            End If
            Data = SNMP_HW_Discover_Dell_iDrac_FAN(NetworkAgentID, IPAddress, Cred)
            If Not IsNothing(Data) Then
                For Each DataValue In Data
                    MonSettingDiscovery = New SNMPMonitorConfiguration
                    MonSettingDiscovery.MonAgentType = MonitorAgentType.SNMPAgent
                    MonSettingDiscovery.MonType = MonitorType.HW_FAN
                    MonSettingDiscovery.OID = DataValue.Index
                    MonSettingDiscovery.Description = DataValue.Name
                    MonSettingDiscovery.Active = True

                    ManagedNetworkDevices.Add(MonSettingDiscovery)

                Next
                Return ManagedNetworkDevices
            Else

                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ManagedNetworkDevices = Nothing
            MonSettingDiscovery = Nothing
            SNMPValues = Nothing
            Data = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Walks the fan table. A Nothing walk result falls through to the final Return Nothing, since
    ''' the Try block only returns from inside its If.
    ''' </summary>
    Public Function SNMP_HW_Discover_Dell_iDrac_FAN(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_FAN)
        Dim SnmpWalkData As List(Of SNMP_Walk_Data)
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkData = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.700.12.1", Cred, Cred.Timeout, SNMPWalkMethod.GetBulk)
            If Not IsNothing(SnmpWalkData) Then
                Return WalkTo_HW_Dell_iDrac_FAN(SnmpWalkData)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SnmpWalkData = Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Fan parser: index rows under .2.1. create entries, then .19.1. sets Name, .6.1. sets Value
    ''' and .5.1. sets Status through last-arc lookup. Column 19 sorts after 5 and 6, so each
    ''' entry's reading and status are set before its name.
    ''' </summary>
    Public Function WalkTo_HW_Dell_iDrac_FAN(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_FAN)
        Dim assetMems As New List(Of Asset_HW_FAN)

        Try
            If Not IsNothing(WalkData) Then
                For Each wd In WalkData
                    Dim currentIndex As Long
                    Dim currMem As Asset_HW_FAN

                    If wd.OID.StartsWith(".") Then wd.OID = Microsoft.VisualBasic.Right(wd.OID, wd.OID.Length - 1)
                    Dim strArr() As String = Split(wd.OID, ".")

                    Select Case True
                        ' A duplicate index value adds a second entry with the same Index.
                        ' List.Find returns the first match, so later column rows only update that
                        ' first entry.
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.12.1.2.1.") 'index
                            currMem = New Asset_HW_FAN
                            currMem.Index = CInt(wd.Value)
                            assetMems.Add(currMem)
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.12.1.19.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_FAN = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Name = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.12.1.6.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_FAN = assetMems.Find(Function(p) p.Index = currentIndex)
                            ' Value receives the raw walk value, and its unit and scale are not
                            ' changed here.
                            currMem_.Value = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.12.1.5.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_FAN = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Status = wd.Value
                    End Select

                Next
                Return assetMems
            Else
                Return assetMems
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region

    'Chassis Temp
#Region "Host Ressource iDrac Temp"
    ''' <summary>
    ''' Produces HW_Temp monitor configurations, one per entry returned by the temperature parser.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWHDelliDracTemp(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim ManagedNetworkDevices As ArrayList
        Dim MonSettingDiscovery As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim Data As List(Of Asset_HW_Temp)
        Try
            ManagedNetworkDevices = New ArrayList
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                If Not NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then Return ManagedNetworkDevices
            End If
            Data = SNMP_HW_Discover_Dell_iDrac_Temp(NetworkAgentID, IPAddress, Cred)
            If Not IsNothing(Data) Then
                For Each DataValue In Data
                    MonSettingDiscovery = New SNMPMonitorConfiguration
                    MonSettingDiscovery.MonAgentType = MonitorAgentType.SNMPAgent
                    MonSettingDiscovery.MonType = MonitorType.HW_Temp
                    MonSettingDiscovery.OID = DataValue.Index
                    MonSettingDiscovery.Description = DataValue.Name
                    MonSettingDiscovery.Active = True

                    ManagedNetworkDevices.Add(MonSettingDiscovery)

                Next
                Return ManagedNetworkDevices
            Else

                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ManagedNetworkDevices = Nothing
            MonSettingDiscovery = Nothing
            SNMPValues = Nothing
            Data = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Walks the temperature table with the shared zero-timeout default.
    ''' </summary>
    Public Function SNMP_HW_Discover_Dell_iDrac_Temp(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_Temp)
        Dim SnmpWalkData As List(Of SNMP_Walk_Data)
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkData = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.700.20.1", Cred, Cred.Timeout, SNMPWalkMethod.GetBulk)
            If Not IsNothing(SnmpWalkData) Then
                Return WalkTo_HW_Dell_iDrac_Temp(SnmpWalkData)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SnmpWalkData = Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Temperature parser: rows under .2.1. create entries, and rows under .8.1., .4.1., .6.1. and
    ''' .5.1. set Name, Settings, Value and Status, each found by the OID's last arc. Rows outside
    ''' these five prefixes match no case and are ignored.
    ''' </summary>
    Public Function WalkTo_HW_Dell_iDrac_Temp(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_Temp)
        Dim assetMems As New List(Of Asset_HW_Temp)

        Try
            If Not IsNothing(WalkData) Then
                For Each wd In WalkData
                    Dim currentIndex As Long
                    Dim currMem As Asset_HW_Temp

                    If wd.OID.StartsWith(".") Then wd.OID = Microsoft.VisualBasic.Right(wd.OID, wd.OID.Length - 1)
                    Dim strArr() As String = Split(wd.OID, ".")

                    Select Case True
                        ' Every later lookup depends on this column appearing first in WalkData.
                        ' With an empty walk the loop never runs, and an empty list is returned.
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.2.1.") 'index
                            currMem = New Asset_HW_Temp
                            currMem.Index = CInt(wd.Value)
                            assetMems.Add(currMem)
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.8.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Temp = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Name = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.4.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Temp = assetMems.Find(Function(p) p.Index = currentIndex)
                            ' Settings takes the raw value through implicit conversion, like Value
                            ' and Status below.
                            currMem_.Settings = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.6.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Temp = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Value = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.700.20.1.5.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Temp = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Status = wd.Value
                    End Select

                Next
                Return assetMems
            Else
                Return assetMems
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region

    'Chassis Voltage
#Region "Host Ressource iDrac Voltage"
    ''' <summary>
    ''' Produces HW_Voltage monitor configurations from the voltage parser, with the same three
    ''' possible results as the other discovery functions.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResoucesHWHDelliDracVoltage(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As ArrayList
        Dim ManagedNetworkDevices As ArrayList
        Dim MonSettingDiscovery As SNMPMonitorConfiguration
        Dim SNMPValues As List(Of SNMP_Data_Value)
        Dim Data As List(Of Asset_HW_Voltage)
        Try
            ManagedNetworkDevices = New ArrayList
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                If Not NetworkAgentService.NetworkAgentExist(NetworkAgentID) Then Return ManagedNetworkDevices
            End If
            Data = SNMP_HW_Discover_Dell_iDrac_Voltage(NetworkAgentID, IPAddress, Cred)
            If Not IsNothing(Data) Then
                For Each DataValue In Data
                    MonSettingDiscovery = New SNMPMonitorConfiguration
                    MonSettingDiscovery.MonAgentType = MonitorAgentType.SNMPAgent
                    MonSettingDiscovery.MonType = MonitorType.HW_Voltage
                    MonSettingDiscovery.OID = DataValue.Index
                    MonSettingDiscovery.Description = DataValue.Name
                    MonSettingDiscovery.Active = True

                    ManagedNetworkDevices.Add(MonSettingDiscovery)

                Next
                Return ManagedNetworkDevices
            Else

                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ManagedNetworkDevices = Nothing
            MonSettingDiscovery = Nothing
            SNMPValues = Nothing
            Data = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Walks the voltage table, whose root shares the .600. branch with the power-supply table but
    ''' ends in .20.1 instead of .12.1.
    ''' </summary>
    Public Function SNMP_HW_Discover_Dell_iDrac_Voltage(NetworkAgentID As String, IPAddress As String, Cred As DeviceCredential) As List(Of Asset_HW_Voltage)
        Dim SnmpWalkData As List(Of SNMP_Walk_Data)
        Try
            If Cred.Timeout = 0 Then Cred.Timeout = 10000
            SnmpWalkData = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.674.10892.5.4.600.20.1", Cred, Cred.Timeout, SNMPWalkMethod.GetBulk)
            If Not IsNothing(SnmpWalkData) Then
                Return WalkTo_HW_Dell_iDrac_Voltage(SnmpWalkData)
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            SnmpWalkData = Nothing
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Voltage parser with the same phases: rows of the index column create entries, then .8.1.,
    ''' .6.1. and .5.1. fill Name, Value and Status.
    ''' </summary>
    Public Function WalkTo_HW_Dell_iDrac_Voltage(WalkData As List(Of SNMP_Walk_Data)) As List(Of Asset_HW_Voltage)
        Dim assetMems As New List(Of Asset_HW_Voltage)

        Try
            If Not IsNothing(WalkData) Then
                For Each wd In WalkData
                    Dim currentIndex As Long
                    Dim currMem As Asset_HW_Voltage

                    If wd.OID.StartsWith(".") Then wd.OID = Microsoft.VisualBasic.Right(wd.OID, wd.OID.Length - 1)
                    Dim strArr() As String = Split(wd.OID, ".")

                    Select Case True
                        ' The index column's value, passed through CInt, becomes the entry's
                        ' Index. A value that is non-numeric or outside the Integer range throws,
                        ' and the empty Catch then makes the function return Nothing.
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.20.1.2.1") 'index
                            currMem = New Asset_HW_Voltage
                            currMem.Index = CInt(wd.Value)
                            assetMems.Add(currMem)
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.20.1.8.1.")
                            ' Example: the OID "1.3.6.1.4.1.674.10892.5.4.600.20.1.8.1.5" splits
                            ' so that its last element, "5", selects the entry with Index 5 to
                            ' receive the Name.
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Voltage = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Name = wd.Value.ToString()
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.20.1.6.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Voltage = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Value = wd.Value
                        Case wd.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.600.20.1.5.1.")
                            currentIndex = strArr(strArr.Length - 1)
                            Dim currMem_ As Asset_HW_Voltage = assetMems.Find(Function(p) p.Index = currentIndex)
                            currMem_.Status = wd.Value
                    End Select

                Next
                ' A walk with no index rows reaches this Return with an empty list, which the
                ' discovery function turns into an empty ArrayList rather than Nothing.
                Return assetMems
            Else
                Return assetMems
            End If
        Catch ex As Exception
        End Try
    End Function
#End Region
#End Region
End Module
