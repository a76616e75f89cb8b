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
End Enum
