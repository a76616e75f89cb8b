' Sweeps a numeric address range and builds one collection of discovered devices, probing each
' address by ICMP ping or ARP, either from this machine or through a network agent service. Scan
' expands the range into an array and hands each address to ScanDevice on at most two parallel
' workers. ScanDevice checks whether the host answers, then adds MAC, DNS name and optional SNMP,
' WMI and Redfish results to each live host before it picks a device type. The workers share
' DeviceCollection and its counters under _CollectionLock and report progress through events
' raised on worker threads. ScanSettings must be assigned before Scan, because its setter copies
' the settings ID that Scan stamps on the collection.
Imports PelbeVel
Imports NSSnmpInfo
Imports NSWMI

Public Class netScannerClass
    ''' <summary>
    ''' Written by the ScanSettings setter from the settings ID; Scan copies it into
    ''' DeviceCollection.ScanID when it starts.
    ''' </summary>
    Public _ScanGUID As String
    ''' <summary>
    ''' DeviceFound, DeviceNotFound and most Logmessage calls are raised from the parallel workers,
    ''' so handlers can run at the same time on pool threads rather than on the thread that called
    ''' Scan.
    ''' </summary>
    Public Event DeviceFound(ByVal Device As DiscoveredDevice)
    Public Event DeviceNotFound(ByVal Device As DiscoveredDevice)
    ''' <summary>
    ''' Raised once per Scan call, on both the normal and the exception path, carrying the shared
    ''' collection.
    ''' </summary>
    Public Event FinishedScan(ByVal Devices As DiscoveredDevicesCollection)
    Public Event Logmessage(ByVal Timestamp As DateTime, ByVal Message As String)
    ''' <summary>
    ''' Shared by every worker. Scan never clears it, so calling Scan again on the same instance
    ''' keeps adding entries and raising the counts.
    ''' </summary>
    Public DeviceCollection As New DiscoveredDevicesCollection
    Private _ScanStartTime As DateTime
    Private _StartRange As Long
    Private _EndRange As Long
    Private _Credentials As List(Of DeviceCredential)
    Private _Settings As DiscoverySettings
    ''' <summary>
    ''' Taken around every Add and counter update on DeviceCollection, so the found and not-found
    ''' counts stay in step with the entries across the two workers.
    ''' </summary>
    Private ReadOnly _CollectionLock As New Object

    Public ReadOnly Property ScanrStartTime() As DateTime
        Get
            Return _ScanStartTime
        End Get

    End Property

    Public Property ScanSettings() As DiscoverySettings
        Get
            Return _Settings
        End Get
        Set(ByVal value As DiscoverySettings)
            ' The ID is read at once, so assigning Nothing throws here.
            _Settings = value
            _ScanGUID = _Settings.ID
        End Set
    End Property

    Public ReadOnly Property StartRange() As Long
        Get
            Return _StartRange
        End Get

    End Property

    Public ReadOnly Property EndIPRange() As Long
        Get
            Return _EndRange
        End Get

    End Property

    Public ReadOnly Property ScanGUID() As String
        Get
            Return _ScanGUID
        End Get
    End Property

    ''' <summary>
    ''' Win32 SendARP returns zero on success and fills pMacAddr. PhyAddrLen must hold the buffer
    ''' size on input, and the call writes back the number of bytes it actually filled.
    ''' </summary>
    Public Declare Function SendARP Lib "iphlpapi.dll" (ByVal DestIP As UInt32, ByVal SrcIP As UInt32, ByVal pMacAddr As Byte(), ByRef PhyAddrLen As Integer) As Integer

    ''' <summary>
    ''' Runs the whole sweep synchronously: it returns only after every address has been probed and
    ''' FinishedScan has been raised.
    ''' </summary>
    Public Sub Scan()
        Try
            _ScanStartTime = DateTime.Now
            DeviceCollection.ScanID = _ScanGUID
            RaiseEvent Logmessage(DateTime.Now, "Scanner Discovery Starting!")
            Dim watch As System.Diagnostics.Stopwatch
            watch = New System.Diagnostics.Stopwatch()
            watch.Start()

            If Not IsNothing(_Settings) = True Then
                Dim startIP As Long = 0
                Dim endIP As Long = 0
                startIP = _Settings.StartIP
                endIP = _Settings.EndIP
                ' A reversed range probes nothing and falls through to the summary steps below.
                If startIP <= endIP Then
                    RaiseEvent Logmessage(DateTime.Now, "Scanning from " + INET_NTOA(_Settings.StartIP) + " to " + INET_NTOA(_Settings.EndIP))

                    ' In VB the array bound is the upper index, so this holds endIP - startIP + 1
                    ' slots. For example, start 10 and end 12 give Devices(2), which is three
                    ' addresses. If the range is wider than Int32 allows, CType throws
                    ' OverflowException. The Catch then ends Scan and raises FinishedScan with
                    ' what was collected.
                    Dim Devices(CType(endIP - startIP, Int32)) As Long
                    ' position runs from 0 alongside counter, so slot i holds startIP + i.
                    Dim position As Integer = 0
                    For counter As Long = startIP To endIP
                        Devices(position) = counter
                        position = position + 1
                    Next

                    ' At most two addresses are probed at once. ForEach blocks until all are done,
                    ' so the stopwatch below times the full sweep.
                    Dim Po As New ParallelOptions() With {.MaxDegreeOfParallelism = 2}
                    Parallel.ForEach(Devices, Po, Sub(dev)
                                                      ' Scan passes _Settings.NetworkAgentID here.
                                                      ' ScanDevice reads the agent ID both from this
                                                      ' argument and from _Settings, and the two hold the
                                                      ' same value on this path.
                                                      ScanDevice(dev, _Settings.NetworkAgentID)
                                                  End Sub)
                End If
            Else
                RaiseEvent Logmessage(DateTime.Now, "Missing settings exiting scanning")
            End If
            watch.Stop()
            ' Stopwatch ticks follow Stopwatch.Frequency and are not TimeSpan ticks, so readers of
            ' DiscoveryTimeTicks must divide by that frequency to get seconds.
            DeviceCollection.DiscoveryTimeTicks = watch.ElapsedTicks
            ' When _Settings is Nothing, this line throws and the catch raises FinishedScan
            ' instead. It is also raised when startIP > endIP,
            ' with an empty collection.
            DeviceCollection.RangeIPStart = _Settings.StartIP
            DeviceCollection.RangeIPEnd = _Settings.EndIP
            RaiseEvent Logmessage(DateTime.Now, "Scanner Discovery Ended ")
            RaiseEvent FinishedScan(DeviceCollection)
        Catch ex As Exception
            ' No log message is raised on this path, and the collection may be partly filled, or
            ' empty if the range conversion overflowed.
            RaiseEvent FinishedScan(DeviceCollection)
        End Try
    End Sub

    ''' <summary>
    ''' Probes one address and always adds exactly one entry to DeviceCollection. An exception
    ''' thrown part way records that address as not found. The method uses ARP or ICMP depending on
    ''' useArp, and goes through the network agent whenever an agent ID is set.
    ''' </summary>
    Private Sub ScanDevice(ByVal IPAddress As Long, ByVal NetworkAgentID As String)
        ' Set inside each lock right after Add. The outer Catch checks it, so an exception thrown
        ' after the entry was stored, for example by a DeviceFound or DeviceNotFound handler, does
        ' not add a second entry for the same address.
        Dim recorded As Boolean = False
        Try
            Dim reply As PingReplyStatus
            ' There are four probe paths. useArp chooses ARP over ICMP, and a non-empty agent ID
            ' sends the probe through NetworkAgentService instead of this machine.
            If _Settings.useArp = False Then
                If Not String.IsNullOrEmpty(_Settings.NetworkAgentID) Then
                    reply = NetworkAgentService.NetworkAgent_Ping(NetworkAgentID, INET_NTOA(IPAddress), _Settings.ICMPTimeout)
                Else
                    reply = PingDevice(INET_NTOA(IPAddress), _Settings.ICMPTimeout)
                End If


            Else
                If Not String.IsNullOrEmpty(_Settings.NetworkAgentID) Then
                    reply = NetworkAgentService.NetworkAgent_PingArp(NetworkAgentID, INET_NTOA(IPAddress))
                Else
                    reply = ScanArp(INET_NTOA(IPAddress))
                End If
            End If
            ' A Nothing reply counts as a failed probe: the entry is stored inactive with RTT -1.
            If IsNothing(reply) Then
                Dim newDiscoveredDevice As DiscoveredDevice = New DiscoveredDevice
                newDiscoveredDevice.Active = False

                newDiscoveredDevice.IPAddress = IPAddress
                newDiscoveredDevice.NetworkAgentID = _Settings.NetworkAgentID
                newDiscoveredDevice.RTT = -1
                SyncLock _CollectionLock
                    DeviceCollection.NotDiscoveredetDevices = DeviceCollection.NotDiscoveredetDevices + 1

                    DeviceCollection.Add(newDiscoveredDevice)
                    recorded = True
                End SyncLock
                RaiseEvent DeviceNotFound(newDiscoveredDevice)
            Else
                ' Only a live reply goes on to MAC, DNS and protocol lookups. Each protocol step
                ' below replaces newDiscoveredDevice with the object its helper returns.
                If reply.Status = True Then
                    Dim newDiscoveredDevice As DiscoveredDevice = New DiscoveredDevice
                    newDiscoveredDevice.IPAddress = IPAddress
                    newDiscoveredDevice.RTT = reply.RTT
                    newDiscoveredDevice.NetworkAgentID = _Settings.NetworkAgentID

                    If String.IsNullOrEmpty(reply.MacAddress) Then
                        newDiscoveredDevice.MacAddress = ""
                    Else
                        newDiscoveredDevice.MacAddress = reply.MacAddress
                    End If
                    ' PingDevice never sets MacAddress, so ICMP hits normally reach this fallback.
                    ' ARP hits usually arrive with a MAC already.
                    If String.IsNullOrEmpty(reply.MacAddress) Then
                        ' Lookup failures are swallowed, leaving MacAddress empty rather than
                        ' losing the device.
                        Try
                            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                                Dim replyArp As PingReplyStatus = NetworkAgentService.NetworkAgent_PingArp(NetworkAgentID, INET_NTOA(IPAddress))
                                If Not String.IsNullOrEmpty(replyArp.MacAddress) Then newDiscoveredDevice.MacAddress = replyArp.MacAddress
                            Else
                                Dim MclassVar As New MacClass
                                Dim MacAddAPR As String = MclassVar.GetMACStringHex(MclassVar.GetMacAddress(INET_NTOA(IPAddress)))
                                If Not String.IsNullOrEmpty(MacAddAPR) Then newDiscoveredDevice.MacAddress = MacAddAPR
                            End If

                        Catch ex As Exception

                        End Try
                    Else
                        newDiscoveredDevice.MacAddress = reply.MacAddress
                    End If
                    Dim dnsName As String
                    If Not String.IsNullOrEmpty(_Settings.NetworkAgentID) Then
                        dnsName = NetworkAgentService.NetworkAgent_GetDNSName(NetworkAgentID, INET_NTOA(IPAddress))
                    Else
                        dnsName = GetDNSNAme(INET_NTOA(IPAddress))
                    End If
                    ' An empty reverse-lookup result falls back to the address text, so DNSName
                    ' holds something readable instead of staying empty.
                    If Not String.IsNullOrEmpty(dnsName) Then
                        newDiscoveredDevice.DNSName = dnsName
                    Else
                        newDiscoveredDevice.DNSName = INET_NTOA(IPAddress)
                    End If
                    RaiseEvent Logmessage(DateTime.Now, INET_NTOA(IPAddress) + " Reply Successfull , RTT: " + reply.RTT.ToString + " MAC Address: " + newDiscoveredDevice.MacAddress + " DNS: " + newDiscoveredDevice.DNSName)
                    If _Settings.useSNMP = True Then

                        ' SNMP credentials are tried in list order until one sets SNMPSupport; the
                        ' rest are skipped. The first credential that answers therefore supplies
                        ' the stored credential ID and object ID.
                        For Each Credential In _Settings.Credentials
                            If Credential.CredentialType = DeviceCredentialType.SNMP Then
                                If newDiscoveredDevice.SNMPSupport = False Then
                                    newDiscoveredDevice = ScanSNMP(INET_NTOA(IPAddress), Credential, _Settings.SNMPTimeout, newDiscoveredDevice, NetworkAgentID)
                                End If
                            End If
                        Next

                    End If
                    ' Left takes at most 15 characters, the same length as the prefix literal
                    ' tested below. When SNMP gave no object ID, pre is empty.
                    Dim pre As String = Left(newDiscoveredDevice.SNMP_OID, 15)
                    If _Settings.useWMI = True Then
                        For Each Credential In _Settings.Credentials

                            If Credential.CredentialType = DeviceCredentialType.WMI Then
                                ' WMI is tried only when the SNMP object ID starts with that
                                ' prefix or SNMP gave none, and a credential whose Domain is
                                ' exactly "." is skipped. For example, an object ID of
                                ' 1.3.6.1.4.1.9.1.797 gives pre 1.3.6.1.4.1.9.1, so no WMI attempt
                                ' is made.
                                If pre.Equals("1.3.6.1.4.1.311") Or String.IsNullOrEmpty(pre) Then
                                    If Credential.Domain <> "." Then
                                        newDiscoveredDevice = ScanWMI(INET_NTOA(IPAddress), Credential, newDiscoveredDevice, NetworkAgentID)
                                    End If
                                End If
                                ' Checked after each WMI credential, including skipped ones, and
                                ' the loop stops at the first success, so the earliest working
                                ' credential wins.
                                If newDiscoveredDevice.WMISupport = True Then
                                    newDiscoveredDevice.DeviceType = "EVTLOG"
                                    Exit For
                                End If
                            End If

                        Next
                    End If
                    ' Redfish credentials are tried until one succeeds; the loop has no early exit.
                    If _Settings.useRedfish = True Then
                        For Each Credential In _Settings.Credentials

                            If Credential.CredentialType = DeviceCredentialType.Redfish AndAlso Not newDiscoveredDevice.RedfishSupport Then
                                newDiscoveredDevice = ScanRedfish(INET_NTOA(IPAddress), Credential, newDiscoveredDevice, NetworkAgentID)
                                ' A STDSYSLOG type set here can still be overwritten by the SNMP
                                ' classification that follows.
                                If newDiscoveredDevice.RedfishSupport Then newDiscoveredDevice.DeviceType = "STDSYSLOG"
                            End If

                        Next
                    End If
                    ' This runs last, so for any SNMP-capable device the exact object ID string
                    ' decides DeviceType and overrides the EVTLOG or STDSYSLOG set by the WMI and
                    ' Redfish steps. For example, a WMI-capable host whose object ID starts with
                    ' the prefix above but is not 1.3.6.1.4.1.311.1.1.3.1.2 ends up as STDSYSLOG.
                    If _Settings.useSNMP = True Then
                        If newDiscoveredDevice.SNMPSupport = True Then
                            Select Case newDiscoveredDevice.SNMP_OID
                                Case "1.3.6.1.4.1.9.1.670", "1.3.6.1.4.1.9.1.669", "1.3.6.1.4.1.9.1.671", "1.3.6.1.4.1.9.1.672", "1.3.6.1.4.1.9.1.673", "1.3.6.1.4.1.9.1.675", "1.3.6.1.4.1.9.1.676", "1.3.6.1.4.1.9.1.677", "1.3.6.1.4.1.9.1.678", "1.3.6.1.4.1.9.1.745"
                                    newDiscoveredDevice.DeviceType = "PIX"
                                Case "1.3.6.1.4.1.9.1.797"
                                    newDiscoveredDevice.DeviceType = "IOSSWITCH"
                                Case "1.3.6.1.4.1.311.1.1.3.1.2"
                                    newDiscoveredDevice.DeviceType = "EVTLOG"
                                Case Else
                                    newDiscoveredDevice.DeviceType = "STDSYSLOG"

                            End Select
                        End If
                    End If
                    ' Active is set only here, after all lookups. A device that throws during a
                    ' lookup never reaches this point and is recorded by the Catch as not found.
                    newDiscoveredDevice.Active = True
                    SyncLock _CollectionLock
                        DeviceCollection.DiscoveredDevices = DeviceCollection.DiscoveredDevices + 1
                        DeviceCollection.Add(newDiscoveredDevice)
                        recorded = True
                    End SyncLock
                    RaiseEvent DeviceFound(newDiscoveredDevice)

                Else
                    ' Builds the same record as the Nothing-reply branch; keep the two alike so
                    ' the counters and entries agree.
                    Dim newDiscoveredDevice As DiscoveredDevice = New DiscoveredDevice
                    newDiscoveredDevice.Active = False
                    newDiscoveredDevice.IPAddress = IPAddress
                    newDiscoveredDevice.NetworkAgentID = _Settings.NetworkAgentID
                    newDiscoveredDevice.RTT = -1

                    SyncLock _CollectionLock
                        DeviceCollection.NotDiscoveredetDevices = DeviceCollection.NotDiscoveredetDevices + 1
                        DeviceCollection.Add(newDiscoveredDevice)
                        recorded = True
                    End SyncLock
                    RaiseEvent DeviceNotFound(newDiscoveredDevice)
                End If

            End If
        Catch ex As Exception
            ' Uses the NetworkAgentID argument, which Scan fills from _Settings, so the stored
            ' agent ID matches the other branches.
            If Not recorded Then
                Dim failedDevice As DiscoveredDevice = New DiscoveredDevice
                failedDevice.Active = False
                failedDevice.IPAddress = IPAddress
                failedDevice.NetworkAgentID = NetworkAgentID
                failedDevice.RTT = -1
                SyncLock _CollectionLock
                    DeviceCollection.NotDiscoveredetDevices = DeviceCollection.NotDiscoveredetDevices + 1
                    DeviceCollection.Add(failedDevice)
                End SyncLock
                RaiseEvent DeviceNotFound(failedDevice)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the object ID with one credential and, only if that succeeds, fills contact,
    ''' description, name and location on the device. The agent path requests these by their MIB-II
    ''' system OIDs. A failed first read returns the device unchanged.
    ''' </summary>
    Private Function ScanSNMP(ByVal Device As String, ByVal Credential As DeviceCredential, ByVal Timeout As Integer, ByVal newDiscoveredDevice As DiscoveredDevice, ByVal NetworkAgentID As String) As DiscoveredDevice
        Try
            Dim readout As SNMP_Data
            Dim SNMP As New SNMP_Info
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                readout = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, Device, "1.3.6.1.2.1.1.2.0", Credential, Timeout)
            Else
                readout = SNMP.getSNMP_SysObjectID(Device, Credential.CommunityRead, "", Credential.ProtocolVersion, Timeout, 2)
            End If


            If Not IsNothing(readout) Then
                Dim readoutstring As String = readout.Value
                If Not IsNothing(readoutstring) Then
                    If readoutstring.Length > 0 Then
                        ' A value containing the text "timed out" counts as a failure even though
                        ' a reply came back, so SNMPSupport stays false and the caller tries the
                        ' next credential.
                        If Not readoutstring.Contains("timed out") Then
                            newDiscoveredDevice.CredentialSNMP_ID = Credential.ID
                            newDiscoveredDevice.SNMPSupport = True
                            newDiscoveredDevice.SNMP_OID = readoutstring
                            ' Each of the four follow-up reads stores an empty string, rather than
                            ' leaving the field unset, when the reply or its value is missing.
                            Dim SNMPcontact As SNMP_Data
                            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                                SNMPcontact = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, Device, "1.3.6.1.2.1.1.4.0", Credential, Timeout)
                                If Not IsNothing(SNMPcontact) Then
                                    If Not SNMPcontact.Value Is Nothing Then
                                        If Not String.IsNullOrEmpty(SNMPcontact.Value.ToString) Then
                                            newDiscoveredDevice.SNMP_SystemContact = SNMPcontact.Value.ToString
                                        Else
                                            newDiscoveredDevice.SNMP_SystemContact = ""
                                        End If

                                    Else

                                        newDiscoveredDevice.SNMP_SystemContact = ""
                                    End If

                                Else
                                    newDiscoveredDevice.SNMP_SystemContact = ""
                                End If
                            Else
                                ' Unlike the object ID read, the local contact, description and
                                ' name reads are not given Timeout, and the local location read
                                ' passes its own fixed arguments.
                                SNMPcontact = SNMP.getSNMP_Syscontact(Device, Credential.CommunityRead, "", Credential.ProtocolVersion)
                                If Not IsNothing(SNMPcontact) Then
                                    If Not IsNothing(SNMPcontact.Value) Then
                                        newDiscoveredDevice.SNMP_SystemContact = SNMPcontact.Value.ToString
                                    Else
                                        newDiscoveredDevice.SNMP_SystemContact = ""
                                    End If

                                Else
                                    newDiscoveredDevice.SNMP_SystemContact = ""

                                End If
                            End If
                            Dim SNMPDescr As SNMP_Data
                            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                                SNMPDescr = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, Device, "1.3.6.1.2.1.1.1.0", Credential, Timeout)
                                If Not IsNothing(SNMPDescr) Then
                                    If Not IsNothing(SNMPDescr.Value) Then
                                        newDiscoveredDevice.SNMP_SystemDescription = SNMPDescr.Value.ToString
                                    Else
                                        newDiscoveredDevice.SNMP_SystemDescription = ""
                                    End If

                                Else
                                    newDiscoveredDevice.SNMP_SystemDescription = ""
                                End If
                            Else
                                SNMPDescr = SNMP.getSNMP_SysDescr(Device, Credential.CommunityRead, "", Credential.ProtocolVersion)
                                If Not IsNothing(SNMPDescr) Then
                                    If Not IsNothing(SNMPDescr.Value) Then
                                        newDiscoveredDevice.SNMP_SystemDescription = SNMPDescr.Value.ToString
                                    Else
                                        newDiscoveredDevice.SNMP_SystemDescription = ""
                                    End If

                                Else
                                    newDiscoveredDevice.SNMP_SystemDescription = ""
                                End If
                            End If
                            Dim SNMPname As SNMP_Data
                            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                                SNMPname = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, Device, "1.3.6.1.2.1.1.5.0", Credential, Timeout)
                                If Not IsNothing(SNMPname) Then
                                    If Not IsNothing(SNMPname.Value) Then
                                        newDiscoveredDevice.SNMP_SystemName = SNMPname.Value.ToString
                                    Else
                                        newDiscoveredDevice.SNMP_SystemName = ""
                                    End If

                                Else
                                    newDiscoveredDevice.SNMP_SystemName = ""
                                End If

                            Else
                                SNMPname = SNMP.getSNMP_SysName(Device, Credential.CommunityRead, "", Credential.ProtocolVersion)
                                If Not IsNothing(SNMPname) Then
                                    If Not IsNothing(SNMPname.Value) Then
                                        newDiscoveredDevice.SNMP_SystemName = SNMPname.Value.ToString
                                    Else
                                        newDiscoveredDevice.SNMP_SystemName = ""
                                    End If

                                Else
                                    newDiscoveredDevice.SNMP_SystemName = ""
                                End If

                            End If

                            Dim SNMPLOC As SNMP_Data
                            If Not String.IsNullOrEmpty(NetworkAgentID) Then

                                SNMPLOC = NetworkAgentService.NetworkAgent_SNMPGet(NetworkAgentID, Device, "1.3.6.1.2.1.1.6.0", Credential, Timeout)
                                If Not IsNothing(SNMPLOC) Then
                                    If Not IsNothing(SNMPLOC.Value) Then
                                        newDiscoveredDevice.SNMP_SystemLocation = SNMPLOC.Value.ToString
                                    Else
                                        newDiscoveredDevice.SNMP_SystemLocation = ""
                                    End If

                                Else
                                    newDiscoveredDevice.SNMP_SystemLocation = ""
                                End If
                            Else
                                SNMPLOC = SNMP.getSNMP_SysLocation(Device, Credential.CommunityRead, "", 3000, 3, Credential.ProtocolVersion)
                                If Not IsNothing(SNMPLOC) Then
                                    If Not IsNothing(SNMPLOC.Value) Then
                                        newDiscoveredDevice.SNMP_SystemLocation = SNMPLOC.Value.ToString
                                    Else
                                        newDiscoveredDevice.SNMP_SystemLocation = ""
                                    End If

                                Else
                                    newDiscoveredDevice.SNMP_SystemLocation = ""
                                End If

                            End If
                        End If
                    End If
                End If
            End If
            Return newDiscoveredDevice
        Catch ex As Exception
            ' An exception keeps every field set before it, including SNMPSupport True if the
            ' object ID read had already succeeded.
            Return newDiscoveredDevice
        End Try

    End Function

    ''' <summary>
    ''' Tests one WMI credential, either through the agent, where success means a non-empty OS
    ''' caption came back, or by opening a local WMIClass connection. The agent path copies
    ''' username, password and domain onto the device, while the local path stores only the
    ''' credential ID.
    ''' </summary>
    Private Function ScanWMI(ByVal device As String, ByVal Credentials As DeviceCredential, ByVal discovereddevice As DiscoveredDevice, ByVal NetworkAgentID As String) As DiscoveredDevice
        Dim wmic As WMIClass
        Try
            If Not String.IsNullOrEmpty(NetworkAgentID) Then
                Dim OS As String = NetworkAgent_WMIgetSW_OperatingSystem(NetworkAgentID, device, Credentials)
                If String.IsNullOrEmpty(OS) = False Then
                    discovereddevice.WMISupport = True
                    discovereddevice.WMIUsername = Credentials.Username
                    discovereddevice.WMIPassword = Credentials.Password
                    discovereddevice.WMIDomain = Credentials.Domain
                    discovereddevice.WMIOperatingSystem = OS
                    Return discovereddevice
                Else
                    discovereddevice.WMISupport = False
                    Return discovereddevice
                End If

            Else
                wmic = New WMIClass(Credentials, device, False)
                If wmic.IsConnected = True Then
                    discovereddevice.WMISupport = True
                    discovereddevice.CredentialWMI_ID = Credentials.ID
                    discovereddevice.WMIOperatingSystem = wmic.WMIgetSW_OperatingSystem()
                    wmic = Nothing
                    Return discovereddevice
                Else
                    discovereddevice.WMISupport = False
                    Return discovereddevice
                End If
            End If

        Catch ex As Exception
            ' After an exception WMISupport keeps its previous value, which the caller's loop then
            ' checks.
            Return discovereddevice
        Finally
            wmic = Nothing
        End Try
    End Function
    Public Function ScanRedfish(ByVal device As String, ByVal Credentials As DeviceCredential, ByVal discovereddevice As DiscoveredDevice, ByVal NetworkAgentID As String) As DiscoveredDevice
        Dim redp As RedFishApiStandard.RedfishApiClass = Nothing
        Dim rootresult As RedfishApiStandardClasses.RedfishRootserviceResult
        Try
            If Not IsNothing(Credentials) = True Then
                If Not String.IsNullOrEmpty(NetworkAgentID) Then
                Else
                    Select Case Credentials.AuthProtocol
                        Case "HTTP"
                            redp = New RedFishApiStandard.RedfishApiClass(device + ":" + CStr(Credentials.Port), Credentials.Username, Credentials.Password, RedFishApiStandard.RedfishApiClass.HTTPProtocol.http, debugstate:=False)
                        Case "HTTPS"
                            redp = New RedFishApiStandard.RedfishApiClass(device + ":" + CStr(Credentials.Port), Credentials.Username, Credentials.Password, RedFishApiStandard.RedfishApiClass.HTTPProtocol.https, debugstate:=False)
                    End Select
                    If Not IsNothing(redp) = True Then
                        ' A result with Status True copies vendor, version and product from the
                        ' root document and records which credential worked. Status False or a
                        ' Nothing result clears RedfishSupport.
                        rootresult = redp.redfishDiscoverRootService
                        If Not IsNothing(rootresult) = True Then
                            If rootresult.Status Then
                                discovereddevice.RedfishSupport = True
                                discovereddevice.RedfishVendor = rootresult.Root.Vendor
                                discovereddevice.RedfishVersion = rootresult.Root.RedfishVersion
                                discovereddevice.RedfishProduct = rootresult.Root.Product

                                discovereddevice.CredentialRedfish_ID = Credentials.ID
                            Else
                                discovereddevice.RedfishSupport = False
                            End If
                        Else
                            discovereddevice.RedfishSupport = False
                        End If
                    End If
                End If
            End If
            Return discovereddevice
        Catch ex As Exception
            ' After an exception RedfishSupport keeps whatever value it had before this call.
            Return discovereddevice
        Finally
            redp = Nothing
            rootresult = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Asks the agent to run a WMI query for the OS caption and accepts only a result of exactly
    ''' one table with exactly one row. Any other shape, a DBNull value or an exception gives an
    ''' empty string, which ScanWMI reads as no WMI support.
    ''' </summary>
    Public Function NetworkAgent_WMIgetSW_OperatingSystem(ByVal NetworkAgentID As String, ByVal IPAddress As String, ByVal Credential As DeviceCredential) As String
        Dim result As String = ""
        Dim dat As DataSet
        Try
            Dim Query As String = "Select Caption from Win32_OperatingSystem"
            dat = NetworkAgentService.NetworkAgent_WMIQuery(NetworkAgentID, IPAddress, Credential, Query)
            If IsNothing(dat) = False Then
                If dat.Tables.Count = 1 Then
                    If dat.Tables(0).Rows.Count = 1 Then

                        ' The loop body returns on its first pass, so only the single row is ever
                        ' read.
                        For Each row As System.Data.DataRow In dat.Tables(0).Rows
                            If Not IsDBNull(row.Item(0)) = True Then
                                result = row.Item(0).ToString
                                If Not String.IsNullOrEmpty(result) Then Return result Else Return ""

                            Else
                                Return ""
                            End If

                        Next

                    End If
                End If
            End If
            Return result

        Catch ex As Exception
            Return ""
        Finally
            dat = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Gets the MAC with a local ARP request. RTT here is the wall time of the SendARP call in
    ''' milliseconds, not an ICMP echo time.
    ''' </summary>
    Public Function ScanArp(ByVal Device As String) As PingReplyStatus
        Dim StopWatch As New System.Diagnostics.Stopwatch
        Dim _Reply As New PingReplyStatus

        Try

            ' Seven bytes. macAddrLen starts at the buffer size, and SendARP overwrites it with
            ' the length it actually filled.
            Dim macAddr(6) As Byte
            ' Parse throws on text that is not an address, and Address throws for IPv6; the Catch
            ' turns either into Status False.
            Dim targetAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(Device)
            Dim macAddrLen As Integer = macAddr.Length
            StopWatch.Start()
            ' Send ARP
            If SendARP(CType(targetAddress.Address, UInt32), 0, macAddr, macAddrLen) <> 0 Then macAddrLen = 0

            ' If the request failed, the length is 0, ToString returns an empty string and the
            ' reply is a miss.
            Dim macAddrString As String = BitConverter.ToString(macAddr, 0, macAddrLen)

            StopWatch.Stop()
            If Not String.IsNullOrEmpty(macAddrString) Then

                ' A six-byte result 00 1A 2B 3C 4D 5E becomes 00-1A-2B-3C-4D-5E and then
                ' 00:1A:2B:3C:4D:5E.
                macAddrString = macAddrString.Replace("-", ":")
                _Reply.MacAddress = macAddrString
                _Reply.Status = True
                _Reply.RTT = StopWatch.ElapsedMilliseconds
                Return _Reply
            Else
                _Reply.Status = False
                Return _Reply
            End If
        Catch ex As Exception
            _Reply.Status = False
            Return _Reply
        End Try


    End Function


    ''' <summary>
    ''' Sends an ICMP echo through System.Net.NetworkInformation.Ping, with timeout in milliseconds
    ''' as Ping.Send expects. Only Success gives Status True with RoundtripTime; every other status,
    ''' and any exception such as a host name that cannot be resolved, gives Status False.
    ''' </summary>
    Public Function PingDevice(ByVal device As String, ByVal timeout As Integer) As PingReplyStatus
        Dim _Reply As New PingReplyStatus
        Try
            Using PingSender As New System.Net.NetworkInformation.Ping
            Dim Reply As System.Net.NetworkInformation.PingReply
            Reply = PingSender.Send(device, timeout)
            If Reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                _Reply.RTT = Reply.RoundtripTime
                _Reply.Status = True
                Return _Reply
            ElseIf Reply.Status = System.Net.NetworkInformation.IPStatus.TimedOut Then
                _Reply.Status = False
                Return _Reply
            Else
                _Reply.Status = False
                Return _Reply
            End If
            End Using
        Catch ex As Exception
            _Reply.Status = False
            Return _Reply
        End Try

    End Function

    ''' <summary>
    ''' Dns.GetHostEntry on an address string does a reverse lookup. The host name is returned when
    ''' at least one address came back, and an empty string for an empty list or any lookup error,
    ''' which ScanDevice replaces with the address text.
    ''' </summary>
    Public Function GetDNSNAme(ByVal IPAddress As String) As String
        Try
            Dim Result As System.Net.IPHostEntry

            Result = System.Net.Dns.GetHostEntry(IPAddress)
            If Result.AddressList.Length > 0 Then
                If Result.AddressList.Length = 1 Then
                    Return Result.HostName
                Else
                    Return Result.HostName
                End If
            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        End Try


    End Function

End Class
