' Discovers power supplies and fans on a network device over SNMP and reads their health state.
' For each kind, a Discover function walks one subtree through the network agent service using
' get-next. A WalkTo function then turns the walk rows into asset objects keyed by the index in
' the last OID part, and a DiscoverHostResouces function maps those assets into active monitor
' configurations of the matching type. The health-state functions do a single get on the status
' column for one index and substitute a failed SNMP_Data when the agent returns nothing. Each
' public function catches exceptions and returns Nothing.
Imports System.Threading
Imports NSSnmpInfo
Imports PelbeVel

Module NetworkAgent_HWInventory_Cisco


#Region "Cisco PSU"
    Public Function NetworkAgent_DiscoverHostResouces_HW_Cisco_PSU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        Dim SNMPHWInfo As New SNMP_Info
        Dim returnValue As ArrayList
        Dim m As SNMPMonitorConfiguration
        Dim ListSNMPOIDs As List(Of SNMP_Data_Value) 'Liste aller notwendigen OID zum Discovern, in Abhängkeit welche OID Werte eingegeben wurden
        Dim TempListOfSNMPHWPSU As List(Of Asset_HW_PowerSupply)
        Try
            returnValue = New ArrayList

            ' Each asset's Index becomes the monitor OID and its Name the description. That Index
            ' is the same value the health-state function appends to the status column.
            TempListOfSNMPHWPSU = NetworkAgent_SNMP_HW_Discover_Cisco_PSU(NetworkAgentID, IPAddress, Cred)
            If IsNothing(TempListOfSNMPHWPSU) = False Then
                For Each PSUData As Asset_HW_PowerSupply In TempListOfSNMPHWPSU
                    m = New SNMPMonitorConfiguration()
                    m.MonAgentType = MonitorAgentType.NetworkAgent
                    m.MonType = PelbeVel.MonitorType.HWPowerSupply
                    m.OID = PSUData.Index
                    m.Description = PSUData.Name
                    m.Active = True
                    returnValue.Add(m)
                Next
                Return returnValue
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' These assignments run after the Return value is captured, so they do not empty the
            ' list handed back.
            returnValue = Nothing
            m = Nothing
            ListSNMPOIDs = Nothing
            TempListOfSNMPHWPSU = Nothing
            SNMPHWInfo = Nothing
        End Try
    End Function

    Public Function NetworkAgent_SNMP_HW_Discover_Cisco_PSU(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As List(Of PelbeVel.Asset_HW_PowerSupply)
        Dim TempListOfSNMPData As List(Of SNMP_Walk_Data)
        Try
            ' A zero timeout and a non-positive port are replaced with 10000 and 161, the standard
            ' SNMP agent port, before the walk of subtree 1.3.6.1.4.1.9.9.13.1.5 with get-next
            ' requests.
            If Cred.Timeout = 0 Then Cred.Timeout = 10000  'if a sub function didn't hand over a timeout, then use a 10 seconds timeout
            If Cred.Port <= 0 Then Cred.Port = 161
            TempListOfSNMPData = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.13.1.5", Cred, Cred.Timeout, SNMPWalkMethod.GetNext)
            If IsNothing(TempListOfSNMPData) = False Then
                ' A Nothing walk result is passed on as Nothing, while an empty walk gives an
                ' empty list from WalkTo.
                Return WalkTo_HW_Cisco_PSU(TempListOfSNMPData)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            TempListOfSNMPData = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds one asset per name row and fills status and type into the asset with the same index.
    ''' Status and type rows are matched with Find, so their index must already have an asset from
    ''' an earlier name row. A get-next walk returns a table column by column, so column .2 arrives
    ''' before .3 and .4. If Find returns Nothing, setting its field throws and the function returns
    ''' Nothing. Nothing as input gives an empty list.
    ''' </summary>
    Public Function WalkTo_HW_Cisco_PSU(ByVal WalkData As List(Of SNMP_Walk_Data)) As List(Of PelbeVel.Asset_HW_PowerSupply)
        Dim ciscoPsus As New List(Of PelbeVel.Asset_HW_PowerSupply)
        Dim ciscoPSUIfIndex As Long
        Try
            If Not IsNothing(WalkData) Then
                For Each record As SNMP_Walk_Data In WalkData
                    ' Dropping a leading dot lets the prefix tests and the index split work
                    ' whether or not the service reports OIDs with one.
                    If record.OID.StartsWith(".") = True Then record.OID = Right(record.OID, record.OID.Length - 1)

                    ' The last element is the table row index; for example,
                    ' 1.3.6.1.4.1.9.9.13.1.5.1.2.2 gives 2.
                    Dim splitOID() As String = Split(record.OID, ".")
                    Select Case True
                        ' Rows of the .1 column add an asset whose Index is the row value itself,
                        ' with no name.
                        Case record.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.5.1.1.")
                            Dim newCiscoPSu As New Asset_HW_PowerSupply
                            newCiscoPSu.Index = record.Value
                            ciscoPsus.Add(newCiscoPSu)
                        Case record.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.5.1.2.")
                            'Alarmed OID is the psu module Index
                            ciscoPSUIfIndex = splitOID(splitOID.Length - 1)
                            Dim newPSU As New Asset_HW_PowerSupply
                            newPSU.Index = ciscoPSUIfIndex
                            newPSU.Name = record.Value.ToString
                            ciscoPsus.Add(newPSU)
                        Case record.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.5.1.3.")
                            'Alarmed OID is the psu module Index
                            ciscoPSUIfIndex = splitOID(splitOID.Length - 1)
                            Dim namedString As Asset_HW_PowerSupply
                            namedString = ciscoPsus.Find(Function(p) p.Index = ciscoPSUIfIndex)
                            ' The status value goes through CLng, so it must be numeric.
                            namedString.Status = CLng(record.Value)
                        Case record.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.5.1.4.")
                            'Alarmed OID is the psu module Index
                            ciscoPSUIfIndex = splitOID(splitOID.Length - 1)
                            Dim namedString As Asset_HW_PowerSupply
                            namedString = ciscoPsus.Find(Function(p) p.Index = ciscoPSUIfIndex)
                            namedString.PSUType = record.Value
                    End Select


                Next
                Return ciscoPsus
            Else
                Return ciscoPsus
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing for an empty agent ID, an agent the service does not know, or an exception.
    ''' Otherwise it replaces a zero timeout with 10000 and gets the status column for one row; for
    ''' example, PSUIndex 2 reads 1.3.6.1.4.1.9.9.13.1.5.1.3.2. It returns the service result or, if
    ''' that is Nothing, an SNMP_Data with Status False and an error text, so callers still get a
    ''' state object.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHCisco_PSU_HealthState(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, PSUIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then
                Return Nothing
            End If
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000 'if a sub function didn't hand over a timeout, then use a 10 seconds timeout
                Dim returnData As SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.13.1.5.1.3." & PSUIndex, Cred, Cred.Timeout)
                If Not IsNothing(returnData) Then
                    Return returnData
                Else
                    'Create new in order to cover the lack of a state
                    returnData = New SNMP_Data
                    returnData.Status = False
                    returnData.StatusText = "Failed to get Cisco PSU Health"
                    Return returnData
                End If
            End If
        Catch ex As Exception
        End Try
        ' Control reaches here when the agent is unknown or an exception was caught.
        Return Nothing
    End Function
#End Region
#Region "Cisco FAN"
    ''' <summary>
    ''' Uses the same mapping as the power supply discovery, producing HWFan monitor configurations
    ''' from the fan assets.
    ''' </summary>
    Public Function NetworkAgent_DiscoverHostResouces_HW_Cisco_FAN(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As ArrayList
        Dim SNMPHWInfo As New SNMP_Info
        Dim returnValue As ArrayList
        Dim m As SNMPMonitorConfiguration
        Dim ListSNMPOIDs As List(Of SNMP_Data_Value) 'Liste aller notwendigen OID zum Discovern, in Abhängkeit welche OID Werte eingegeben wurden
        Dim TempListOfSNMPHWFAN As List(Of Asset_HW_FAN)
        Try
            returnValue = New ArrayList

            TempListOfSNMPHWFAN = NetworkAgent_SNMP_HW_Discover_Cisco_FAN(NetworkAgentID, IPAddress, Cred)
            If IsNothing(TempListOfSNMPHWFAN) = False Then
                For Each fandata As Asset_HW_FAN In TempListOfSNMPHWFAN
                    m = New SNMPMonitorConfiguration()
                    m.MonAgentType = MonitorAgentType.NetworkAgent
                    m.MonType = PelbeVel.MonitorType.HWFan
                    m.OID = fandata.Index
                    m.Description = fandata.Name
                    m.Active = True
                    returnValue.Add(m)
                Next
                Return returnValue
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            returnValue = Nothing
            m = Nothing
            ListSNMPOIDs = Nothing
            TempListOfSNMPHWFAN = Nothing
            SNMPHWInfo = Nothing
        End Try
    End Function

    Public Function NetworkAgent_SNMP_HW_Discover_Cisco_FAN(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential) As List(Of PelbeVel.Asset_HW_FAN)
        Dim TempListOfSNMPData As List(Of SNMP_Walk_Data)
        Try

            If Cred.Timeout = 0 Then Cred.Timeout = 10000  'if a sub function didn't hand over a timeout, then use a 10 seconds timeout
            If Cred.Port <= 0 Then Cred.Port = 161
            ' Applies the same timeout and port defaults as the power supply walk; the subtree
            ' walked here is 1.3.6.1.4.1.9.9.13.1.4.
            TempListOfSNMPData = NetworkAgentService.NetworkAgent_SNMPWalk(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.13.1.4", Cred, Cred.Timeout, SNMPWalkMethod.GetNext)
            If IsNothing(TempListOfSNMPData) = False Then
                Return WalkTo_HW_Cisco_FAN(TempListOfSNMPData)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            TempListOfSNMPData = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Handles rows like the power supply WalkTo but has no .4 column. Name rows (.2) create fans
    ''' keyed by the last OID part, and status rows (.3) are matched to them with Find, so a status
    ''' row without an earlier name row throws and the function returns Nothing.
    ''' </summary>
    Public Function WalkTo_HW_Cisco_FAN(ByVal WalkData As List(Of SNMP_Walk_Data)) As List(Of PelbeVel.Asset_HW_FAN)
        Dim ciscoFans As New List(Of PelbeVel.Asset_HW_FAN)
        Dim ciscoFANIfIndex As Long
        Try
            If Not IsNothing(WalkData) Then
                For Each record As SNMP_Walk_Data In WalkData
                    If record.OID.StartsWith(".") = True Then record.OID = Right(record.OID, record.OID.Length - 1)

                    Dim splitOID() As String = Split(record.OID, ".")
                    Select Case True
                        Case record.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.4.1.1.")
                            Dim newciscoFan As New Asset_HW_FAN
                            newciscoFan.Index = record.Value
                            ciscoFans.Add(newciscoFan)

                        Case record.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.4.1.2.")
                            'Alarmed OID is the fan module Index
                            ciscoFANIfIndex = splitOID(splitOID.Length - 1)
                            Dim newFan As New Asset_HW_FAN
                            newFan.Index = ciscoFANIfIndex
                            newFan.Name = record.Value.ToString
                            ciscoFans.Add(newFan)

                        Case record.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.4.1.3.")
                            'Alarmed OID is the fan module Index
                            ciscoFANIfIndex = splitOID(splitOID.Length - 1)
                            Dim namedString As Asset_HW_FAN
                            namedString = ciscoFans.Find(Function(p) p.Index = ciscoFANIfIndex)
                            namedString.Status = CLng(record.Value)

                    End Select
                Next
                Return ciscoFans
            Else
                Return ciscoFans
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Works like the power supply health-state function but reads 1.3.6.1.4.1.9.9.13.1.4.1.3 plus
    ''' the index. The parameter named PSUIndex holds the fan's row index here.
    ''' </summary>
    Public Function NetworkAgent_getSNMPHWHCisco_FAN_HealthState(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Cred As DeviceCredential, PSUIndex As String) As SNMP_Data
        Try
            If String.IsNullOrEmpty(NetworkAgentID) = True Then
                Return Nothing
            End If
            If NetworkAgentService.NetworkAgentExist(NetworkAgentID) = True Then
                If Cred.Timeout = 0 Then Cred.Timeout = 10000 'if a sub function didn't hand over a timeout, then use a 10 seconds timeout
                Dim returnData As SNMP_Data = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, IPAddress, "1.3.6.1.4.1.9.9.13.1.4.1.3." & PSUIndex, Cred, Cred.Timeout)
                If Not IsNothing(returnData) Then
                    Return returnData
                Else
                    'Create new in order to cover the lack of a state
                    returnData = New SNMP_Data
                    returnData.Status = False
                    returnData.StatusText = "Failed to get Cisco FAN Health"
                    Return returnData
                End If
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region
#Region "Cisco FRU"

#End Region
End Module
