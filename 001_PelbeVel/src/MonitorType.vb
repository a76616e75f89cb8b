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

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Proccessor = CPU
  MemoryMon = Memory
  VirtualMemoryMon = VirtualMemory
  DiskSpace = Storage
  STORAGEMONITOR = Storage
  TCP = TCPMon
  LDAP = LDAPMon
  ftp = FTPMon
  FileExist = FileExistMon
  DHCPMONITOR = DHCPScopeMon
  DHCPFAILOVERSTATUS = DHCPFailoverStatusMon
  HTTPSCertificate = HTTPSCertMon
  HWHDISKMONITOR = HWHDiskMon
  HWHPSUMONITOR = HWHPSUMon
  HWHTEMPMONITOR = HWHTempMon

  ''' <summary>
  ''' Monitor and data bucket types the server code adds; they count up from 2000.
  ''' </summary>
  OID = 2000
  SNMP
  SNMPInt
  SnmpOnChange
  Number
  Counter
  Percent
  Bytes
  BytesType
  BytesTotalType
  PercentageTotalType
  INTDEC
  USAGEPERCENT
  GenericNumeric
  NUMERICCPUUTIL
  NUMERICSTORAGESIZE
  TEXTALERTSTATUS
  Thresholdbased300
  GeneralCPU
  CPUPercent
  MonitorBaseCPT
  MonitorCPUPercent
  MemoryTotal
  VirtualMemoryTotal
  ResourceMemory
  ResourceStorage
  HR_STORAGE_OID
  SNMPCPUTotal
  SNMPHostStorage
  SNMPWindowsCPU
  SNMPWindowsMemory
  ServicesInstallState
  TOTALDHCPADDR
  PowershellDHCP_UsagePercent
  PowershellDHCPServerFailoverStatus
  VMWareDsUsedSpace
  OPC
  HWHealth
  HWHealthText
  HWFan
  HWPowerSupply
  HWStorage
  HW_Memory
  HW_PhysicalDisk
  HW_PowerSupply
  HW_FAN
  HW_Temp
  HW_Voltage
  CISCO_PSU
  CISCO_FAN
  SNMP_HW_Cisco_PSU
  SNMP_Poller_HW_IDRAC_Memory
  SNMP_Poller_HW_IDRAC_Disk
  SNMP_Poller_HW_IDRAC_PSU
  SNMP_Poller_HW_IDRAC_FAN
  SNMP_Poller_HW_IDRAC_Temp
  SNMP_Poller_HW_IDRAC_Voltage
  IBM_IMM_Memory
  IBM_IMM_Disk
  IBM_IMM_PSU
  IBM_IMM_FAN
  IBM_IMM_Temp
  IBM_IMM_Voltage
  monHWH_IBM_IMM_Voltage
  Lenovo_BMC_HW_Processor
  Lenovo_BMC_HW_Memory
  Lenovo_BMC_HW_Disk
  Lenovo_BMC_HW_PowerSupply
  Lenovo_BMC_HW_PhysicalFAN
  Lenovo_BMC_HW_Temp
  Lenovo_BMC_HW_Voltage
  SNMP_HW_Lenovo_CPU
  SNMP_HW_Lenovo_BMC_Temp
  SNMP_HW_Lenovo_BMC_Voltage
  monHWH_Lenovo_BMC_MEM
  monHWH_Lenovo_BMC_DISK
  monHWH_Lenovo_BMC_PSU
  monHWH_Lenovo_BMC_FAN
  TYPE_MemoryHealth
  TYPE_DiskHealth
  TYPE_PSUHealth
  TYPE_FANHealth
  TYPE_TemperatureHealth
  StorageTable
End Enum
