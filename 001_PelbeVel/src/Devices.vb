Public Enum WMIApplicationType
  WINDOWS
  IIS
  [EXCHANGE]
  SQL
End Enum

Public Enum RemoteManagementProtocol
  Telnet
  SSH
  HTTP
  HTTPS
  FTP
End Enum

''' <summary>
''' Values are implicit, 0 to 3; the comments name the collecting agent.
''' </summary>
Public Enum SNMP_InterfaceType
  ' SNMP
  NormalInterface
  FiberChannelInterface
  ' WMI
  WMIInterface
  ' vm
  VMwareInterfaces

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Network = NormalInterface
  StorageFibre = FiberChannelInterface
  WMI = WMIInterface
  WMINetwork = WMIInterface
  cWMIInterface = WMIInterface

  Ethernet = 4
  [Interface]
  Physical_Interface
  vFirewall_Interface
  VLANinterface
  Tunnel
  PORT_Unclassified
  PORT_Uplink
  PORT_Trunk
  cAgentInterface
End Enum
