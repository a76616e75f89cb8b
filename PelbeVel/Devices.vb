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
''' The first four values are implicit, 0 to 3; the comments name the collecting agent.
''' [Interface], VLANinterface and Tunnel share 0, 1 and 2, the numbers the interface history calls compare with.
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
  [Interface] = 0
  Physical_Interface = 6
  vFirewall_Interface
  VLANinterface = 1
  Tunnel = 2
  PORT_Unclassified = 10
  PORT_Uplink
  PORT_Trunk
  cAgentInterface
End Enum
