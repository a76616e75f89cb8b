''' <summary>
''' Enumerations naming status codes and kinds for network interfaces, virtual infrastructure, SNMP
''' walking and data types, spanning tree, VLANs and LLDP neighbour data. They hold no state or
''' logic and only map names to integers. Several include alias members that equal an earlier
''' member, so more than one spelling parses to the same number. Where values are set explicitly,
''' numbering may start at 1 or leave gaps. A variable left at its zero default, or cast from an
''' unlisted integer, can then hold a value with no name.
''' </summary>
Public Enum Interface_AdminStatus
  up = 1
  down = 2
  testing = 3
End Enum

''' <summary>
''' Numbering starts at 1, so a field of this type left uninitialized holds 0, which matches none of
''' the seven members.
''' </summary>
Public Enum Interface_OperStatus
  up = 1
  down = 2
  testing = 3
  unknown = 4
  dormant = 5
  notPresent = 6
  lowerLayerDown = 7
End Enum

''' <summary>
''' Codes jump from 4 to 22, so an integer such as 10 converted to this type keeps its number but
''' has no member name, and ToString returns the digits.
''' </summary>
Public Enum Interface_WMI_AdminStatus
  Deviceisworkingproperly = 0
  Deviceisnotconfiguredcorrectly = 1
  Windowscannotloadthedriverforthisdevice = 2
  DriverForThisDevicemightbecorruptedorthesystemmaybelowomemoryorotherresources = 3
  DeviceisnotworkingproperlyOneofitsdriversortheregistrymightbecorrupted = 4
  DeviceIsDisabled = 22
End Enum

Public Enum Interface_WMI_OperStatus
  Disconnected = 0
  Connecting = 1
  Connected = 2
  Disconnecting = 3
  HardwareNotPresent = 4
  HardwareDisabled = 5
  HardwareMalfunction = 6
  MediaDisconnected = 7
  Authenticating = 8
  Authenticationsucceeded = 9
  AuthenticationFailed = 10
  InvalidAddress = 11
  CredentialsRequired = 12
End Enum

''' <summary>
''' Values 5, 7 and 8 are unassigned, and ProxmoxVE is fixed at 9 rather than following on from
''' AZURE.
''' </summary>
Public Enum vmInfrastructureType
  vCenter = 1
  ESXi = 2
  SCVMM = 3
  HyperV = 4

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  VMwareVirtualCenter = vCenter
  ''' <summary>
  ''' Each alias equals its target, so formatting such a value may produce either name; compare
  ''' values, not strings.
  ''' </summary>
  VMwareESXi = ESXi
  MicrosoftHyperV = HyperV
  vmWareVcenter = vCenter

  AZURE = 6
  MicrosoftAzure = AZURE
  ProxmoxVE = 9
End Enum


''' <summary>
''' WalkDefault is 0 and WalkWithinSubtree is 1, so GetBulk at 2 continues the same sequence.
''' </summary>
Public Enum SNMPWalkMethod
  WalkDefault
  WalkWithinSubtree

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  WalkNext = WalkDefault
  GetNext = WalkDefault
  SNMPv1 = WalkDefault
  WithinSubtree = WalkWithinSubtree
  WalkSubTree2 = WalkWithinSubtree

  ''' <summary>
  ''' Walks with GetBulk requests (SNMP v2c).
  ''' </summary>
  GetBulk = 2
  BULK = GetBulk
  BulkWalk = GetBulk
End Enum

''' <summary>
''' Members take 0 through 11 in declaration order, so inserting one shifts every later value,
''' including SNMPUnknown.
''' </summary>
Public Enum SNMP_DataType
  SNMPOctetString
  SNMPInteger
  SNMPTimeTicks
  SNMPIPToOctet
  SNMPTruthValue
  SNMPGauge32
  SNMPCounter32
  SNMPCounter64
  SNMPIPAddress
  SNMPNetAddress
  SNMPObjectIdentifier
  SNMPUnknown

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  [Integer] = SNMPInteger
  sInteger = SNMPInteger
  SNMP_Integer = SNMPInteger
  ASN1_INTEGER = SNMPInteger
  OctetString = SNMPOctetString
  OctetStr = SNMPOctetString
  SNMP_Str = SNMPOctetString
  AsciiString = SNMPOctetString
  ''' <summary>
  ''' SNMP_NotSet is 11, the same number as SNMPUnknown.
  ''' </summary>
  SNMP_NotSet = SNMPUnknown
End Enum

Public Enum SNMP_Linux_Process_Status
  running = 1
  runnable = 2
  notRunnable = 3
  invalid = 4
End Enum

Public Enum SNMP_Linux_Process_Type
  unknown = 1
  operatingSystem = 2
  deviceDriver = 3
  application = 4
End Enum


Public Enum Interface_TrunkState
  Unknown = 0
  Trunking = 1
  NotTrunking = 2

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Trunk = Trunking
  Enable = Trunking

  ''' <summary>
  ''' Access starts a new run after the aliases: Access is 3, Off is 4 and VLan is 5.
  ''' </summary>
  Access = 3
  Off
  VLan
End Enum

Public Enum StpProtocolSpecification
  Unknown = 1
  decLb100 = 2
  ieee8021d = 3
End Enum

Public Enum StpPortState
  Disabled = 1
  Blocking = 2
  Listening = 3
  Learning = 4
  Forwarding = 5
  Broken = 6
End Enum

Public Enum StpPortEnable
  Enabled = 1
  Disabled = 2
End Enum


Public Enum vtpVlanState
  operational = 1
  suspended = 2
  mtuTooBigForDevice = 3
  mtuTooBigForTrunk = 4
End Enum

Public Enum vtpVlanType
  ethernet = 1
  fddi = 2
  tokenRing = 3
  fddiNet = 4
  trNet = 5
  deprecated = 6


  ''' <summary>
  ''' VLAN kinds the server code sets; they count up from 7.
  ''' </summary>
  normal = 7
  ''' <summary>
  ''' Continuing from normal at 7, reserved is 8 and normal_mode_remapped_vlans ends at 12.
  ''' </summary>
  reserved
  internal
  secondary
  trunk
  normal_mode_remapped_vlans
End Enum

Public Enum LldpChassisIdSubtype
  chassisComponent = 1
  interfaceAlias = 2
  portComponenet = 3
  macAddress = 4
  networkAddress = 5
  interfaceName = 6
  local = 7
End Enum

Public Enum LldpManAddrIfSubtype
  unknown = 1
  ifIndex = 2
  systemPortNumber = 3
End Enum

''' <summary>
''' Names repeat from LldpChassisIdSubtype with different numbers, for example macAddress is 4 there
''' but 3 here, so a value must not be cast between the two types.
''' </summary>
Public Enum LldpPortIdSubtype
  interfaceAlias = 1
  portComponent = 2
  macAddress = 3
  networkAddress = 4
  interfaceName = 5
  agentCircuitId = 6
  local = 7
End Enum

''' <summary>
''' These are consecutive ordinals without a Flags attribute, so combining them with Or gives a
''' different member, for example bridge 2 Or router 4 equals 6, docsisCableDevice.
''' </summary>
Public Enum LldpSystemCapabilitiesMap
  other = 0
  repeater = 1
  bridge = 2
  wlanAccessPoint = 3
  router = 4
  telephone = 5
  docsisCableDevice = 6
  stationOnly = 7
End Enum
