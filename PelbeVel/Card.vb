''' <summary>
''' Defines flat record classes made only of public fields, with no constructors, properties or
''' methods, so every field starts as Nothing or zero and any caller reads or writes it directly.
''' None of the classes inherits from another or holds a reference to one, and any tie between
''' records rests only on matching text that nothing here checks. Classes marked Serializable can go
''' through .NET runtime serialization such as BinaryFormatter, and the unmarked ones throw
''' SerializationException there. A field name used in more than one class does not always have the
''' same type in each.
''' </summary>
<Serializable> Public Class Citrix_Service
    ''' <summary>
    ''' Held as text, so sorting or comparing records by Index follows string rules: "10" sorts
    ''' before "9".
    ''' </summary>
    Public Index As String
    Public Name As String
    Public IPAddress As String
    Public Port As Integer
    Public Type As Integer
    Public State As Integer
    ''' <summary>
    ''' Long here but Integer in the group member class, so assigning a value above 2,147,483,647
    ''' from this field to that one throws OverflowException.
    ''' </summary>
    Public MaxReqPerConn As Long
    Public AvgTransactionTime As Integer
    Public EstablishedConn As Long
    Public ActiveConn As Long
    Public SurgedCount As Long
    Public TotalRequests As Long
    Public TotalRequestBytes As Long
    Public TotalResponses As Long
    Public TotalResponseBytes As Long
    Public TotalPktsRecvd As Long
    Public TotalPktsSent As Long
    Public TotalSynsRecvd As Long
    Public GslbSiteName As String
    Public AvgSrvTTFB As Long
    Public TotalJsTransatcions As Long
    Public dosQDepth As Long
    Public CurClntConnections As Long
    Public RequestRate As Long
    Public RxBytesRate As Long
    Public TxBytesRate As Long
    Public SynfloodRate As Long
    ''' <summary>
    ''' Text here, while the matching fields in the group member and virtual server classes are
    ''' Long, so moving a value between them needs a conversion such as CLng, which throws
    ''' InvalidCastException on non-numeric text.
    ''' </summary>
    Public TicksSinceLastStateChange As String
    Public TotalClients As Long
    Public TotalServers As Long
    Public MaxClients As Long
    Public ActiveTransactions As Long
    Public ServiceFullName As String
    ''' <summary>
    ''' Kept apart from IPAddress, and nothing here makes the two address fields agree, so each must
    ''' be filled on its own.
    ''' </summary>
    Public InetAddressType As Integer
    Public InetAddress As String
    Public TdId As String
    Public GslbState As Integer
    Public CurSrvrConnections As Long
End Class
''' <summary>
''' Tied to a group only by the text in GroupMemberGroupName and GroupMemberGroupFullName, with no
''' object reference to the group class.
''' </summary>
<Serializable> Public Class Citrix_ServiceGroupMember
    Public Index As String
    Public GroupMemberGroupName As String
    Public GroupMemberName As String
    Public PrimaryIPAddress As String
    Public PrimaryPort As Integer
    Public ServiceType As Integer
    Public State As Integer
    Public Weight As Integer
    Public MaxReqPerConn As Integer
    Public AvgTransactionTime As Integer
    Public EstablishedConn As Long
    Public ActiveConn As Long
    Public SurgeCount As Long
    Public TotalRequests As Long
    Public TotalRequestBytes As Long
    Public TotalResponses As Long
    Public TotalResponseBytes As Long
    Public TotalPktsRecvd As Long
    Public TotalPktsSent As Long
    Public TotalSynsRecvd As Long
    Public GslbSiteName As String
    Public AvgSvrTTFB As Long
    Public TotalJsTransactions As Long
    Public dosQDepth As Long
    Public CurClntConnections As Long
    Public RequestRate As Long
    Public RxBytesRate As Long
    Public TxBytesRate As Long
    Public SynfloodRate As Long
    ''' <summary>
    ''' Long here, whereas TicksSinceLastStateChange in the service class is String.
    ''' </summary>
    Public TicksSinceLastChange As Long
    Public GroupMemberGroupFullName As String
    Public GroupMemberFullname As String
    Public PrimaryInetAddressType As Integer
    Public PrimaryInetAddress As String
    Public GroupMemberServerName As String
    Public TrafficDomain As String
End Class
''' <summary>
''' Holds only identity, type, state and traffic-domain text, with no counters.
''' </summary>
Public Class Citrix_ServiceGroup
    Public Index As String
    Public serviceGroupName As String
    Public serviceGroupType As Integer
    Public serviceGroupState As Integer
    Public serviceGroupFullName As String
    Public TrafficDomain As String
End Class
Public Class Citrix_vServer
    Public Index As String
    Public Name As String
    Public IPAddress As String
    Public Port As Integer
    Public Type As Integer
    Public State As Integer
    Public CurClntConnections As Long
    Public CurSrvConnections As Long
    Public SurgeCount As Long
    Public TotalRequests As Long
    Public TotalRequestBytes As Long
    Public TotalResponses As Long
    Public TotalResponseBytes As Long
    Public TotalPktsRecvd As Long
    Public TotalPktsSent As Long
    Public TotalSynRecvd As Long
    ''' <summary>
    ''' These five per-state counts are independent fields. For example, setting CurServicesUp to 3
    ''' and CurSrvicesDown to 1 leaves TotalServicesBound untouched, so the caller sets it
    ''' separately.
    ''' </summary>
    Public CurSrvicesDown As Long
    Public CurServicesUnknown As Long
    Public CurServicesOutOfSVC As Long
    Public CurServicesTransToOutOfSvc As Long
    Public CurServicesUp As Long
    Public TotMiss As Long
    Public RequestRate As Long
    Public RxBytesRate As Long
    Public TxBytesTate As Long
    Public SynFloodRate As Long
    Public IP6Address As String
    Public TotHits As Long
    Public TotSpillOvers As Long
    Public TotalClients As Long
    Public ClentConnOpenRate As Long
    Public Fullname As String
    Public CurSslVpnUsers As Long
    Public TotalServicesBound As Long
    Public Health As Integer
    Public TicksSinceLastStateChange As Long
    Public EntityType As Integer
    Public TotalServer As Long
    Public ActiveActiveState As Integer
    Public InvalidRequestResponse As Long
    Public InvalidRequestResponseDropped As Long
    Public TrafficDomainId As String
    Public SoThreshold As Integer
    Public EstablishedConn As Long
    Public CurTotalVPNUsers As Long
    Public CurMptcpSessions As Long
    Public CursubflowConn As Long
    Public CurEffState As Integer
    Public CirPersistenceSessions As Long
End Class
''' <summary>
''' Names its service by the ServiceName and ServiceFullName text and holds no reference to a
''' service record.
''' </summary>
Public Class Citrix_vServerService
    Public Index As String
    Public ServiceHits As Long
    Public PersistentHits As Long
    Public Weight As Integer
    Public ServiceName As String
    Public ServiceFullName As String
    Public FullName As String
    Public ServiceEntityType As Integer
End Class
Public Class Citrix_csPolicy
    Public Index As String
    Public PolicyName As String
    Public PolicyDestVserverName As String
    ''' <summary>
    ''' The class neither combines PolicyHitsLow and PolicyHitsHigh nor checks them against
    ''' PolicyHits, so the caller sets all three.
    ''' </summary>
    Public PolicyHitsLow As Long
    Public PolicyHitsHigh As Long
    Public PolicyHits As Long
End Class
''' <summary>
''' Status and mode fields such as APOperationStatus and APAdminStatus are raw Integer codes with no
''' enumeration, so their meaning lies with whatever code reads them.
''' </summary>
<Serializable> Public Class Cisco_APEntry
    Public Index As String
    Public APDot3MacAddress As String
    Public APNumofSlots As Integer
    Public APName As String
    Public APLocation As String
    Public APMonitorOnlyMode As Integer
    Public APOperationStatus As Integer
    Public APSoftwareVersion As String
    Public APBootVersion As String
    Public APPrimaryMwarName As String
    ''' <summary>
    ''' APReset and APClearConfig are String, unlike the numeric mode and status fields around them.
    ''' </summary>
    Public APReset As String
    Public APStatsTimer As Long
    Public APPortNumber As Integer
    Public APModel As String
    Public APSerialNumber As String
    Public APClearConfig As String
    Public APIpAddress As String
    Public APMirrorMode As Integer
    Public APRemoteModeSupport As Integer
    Public APType As Integer
    Public APSecondaryMwarName As String
    Public APTertiaryMwarName As String
    Public APisStaticIP As Integer
    Public APNetmask As String
    Public APgateway As String
    Public APStaticIPAddress As String
    Public APBridgingSupport As Integer
    Public APGroupVlanName As String
    Public APIOSVersion As String
    Public APCertificateType As Integer
    Public APEthernetMacAddress As String
    Public APAdminStatus As Integer
End Class
''' <summary>
''' Has no Index field, so a record is told apart only by its own values such as LApSysMacAddress.
''' </summary>
<Serializable> Public Class LWAPP_AP_Entry
    Public LApSysMacAddress As String
    Public LApIfMacAddress As String
    Public LapMaxNumberOfDot11Slots As Integer
    Public LApEntPhysicalIndex As Integer
    Public LApName As String
    ''' <summary>
    ''' Uptime and join-time values are Long, so large counts fit without overflow.
    ''' </summary>
    Public LApSysUptime As Long
    Public LLwappUptime As Long
    Public LLwappJoinTakenTime As Long
    Public LApMaxNumberOfEthernetSLots As Integer
    Public LApPrimaryControllerAddressType As Integer
    Public LApPrimaryControllerAddress As String
    Public LApSecondaryControllerAddressType As Integer
    Public LApsecondaryControllerAddress As String
    Public LApTertiaryControllerAddressType As Integer
    Public LApTertiaryControllerAddress As String
    Public LApLastRebootReason As String
    Public LApEncryptionEnable As Integer
    Public LApFailoverPriority As Integer
    Public LApPowerStatus As Integer
    Public LApTelnetEnable As Integer
    Public LApSshEnable As Integer
    Public LApPreStdStateEnabled As Integer
    Public LApPwrInjectorStateEnabled As Integer
    Public LApPwrInjectorSelection As Integer
    Public LApPwrInjectorSwMacAddr As String
    Public LApWipsEnable As Integer
    Public LApMonitorModeOptimization As Integer
    Public LApDomainName As String
    Public LApNameServerAddressType As Integer
    Public LApNameServerAddress As String
    Public LApAMSDUEnable As Integer
    Public LApEncryptionSupported As Integer
    Public LApRogueDetectionEnabled As Integer
    Public LApTCPMss As Integer
    Public LApDataEncryptionStatus As Integer
    Public LApNsiKey As String
    ''' <summary>
    ''' String here, while APAdminStatus in the entry class above is Integer, so copying between the
    ''' two needs a conversion.
    ''' </summary>
    Public LapAdminStatus As String
    Public LApPortNumber As Integer
    Public LApRetransmitCount As Integer
    Public LApRetransmitTimeoute As Integer
End Class
''' <summary>
''' Holds two client counts and no field naming an access point, so the pairing with a point is kept
''' outside the record.
''' </summary>
<Serializable> Public Class Cisco_APClientCount
    Public ClientCount_24Ghz As Integer
    Public ClientCount_50Ghz As Integer
End Class
''' <summary>
''' Three text fields only, and an empty or Nothing ID is not rejected here.
''' </summary>
<Serializable> Public Class SLA_Definition
    Public ID As String
    Public Name As String
    Public Description As String
End Class
''' <summary>
''' Its lowercase index is Integer, while every Index field in the other classes is String.
''' </summary>
Public Class SNMP_Linux_Process
    Public index As Integer
    Public Name As String
    Public ID As Integer
    Public Path As String
    Public Paramenters As String
    Public Type As String
    Public Status As String
    Public Priority As Integer
End Class
