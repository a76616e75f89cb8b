Public Enum MonitorType
  CPU = 0
  Memory
  Storage
  Process
  ProcessCount
  VirtualMemory
  PagefileMemory
  ServiceMonitor
  GlobalServiceMonitor

  ''' <summary>
  ''' An explicit value starts a new block and the members after it count up from there, so
  ''' ifWMIInterface is 52.
  ''' </summary>
  ifInterface = 50
  ifFibInterface
  ifWMIInterface

  Cisco_IPSLA = 60

  TCPMon = 80
  UDPMon
  HTTPMon
  HTTPSMon
  SMTPMon
  IMAP4Mon
  POP3Mon
  LDAPMon
  ICMPMon
  FTPMon
  ODBCMon
  FileCountMon
  FileExistMon
  FileLastModified

  DHCPScopeMon = 95
  DHCPFailoverStatusMon

  HTTPSCertMon = 100
  LDAPSCertMon
  SMTPSCertMon

  HTTPJSONMon = 110

  WIFICTRLStatusMon = 150
  WIFIAPStatusMon = 160

  VMHostHardwareHealthStatusMon = 300
  VMClusterStatusMon
  VMDatacenterStatusMon

  HWHCPUMon = 400
  HWHMemMon
  ''' <summary>
  ''' This member skips 402, so the block runs on to HWHChassisMon at 409.
  ''' </summary>
  HWHFanMon = 403
  HWHPSUMon
  HWHArrayMon
  HWHDiskMon
  HWHTempMon ' Temperature sensor
  HWHVoltageMon
  HWHChassisMon


  RAIDStatusMon = 500

  ISCSILunStatusMon = 550

  RedfishChassisHealthStatusMon = 600
  RedfishChassisHealthRollupStatusMon
  RedfishChassisStateMon                ' Ok, Degraded, critical
  RedfishChassisPowerStateMon           ' On, off
  ''' <summary>
  ''' This member restarts at 610, so the chassis members end at 603.
  ''' </summary>
  RedfishFanHealthStateMon = 610        ' Health
  RedfishFanStateMon                    ' Enabled
  RedfishFanReadingMon                  ' tach value

  Custom = 1000
  CustomCommandLine
End Enum
