''' <summary>
''' Numbers every kind of monitor and data bucket the server handles, in blocks by family: local
''' resources from 0, interfaces from 50, network services from 80, certificates from 100, VMware
''' from 300, hardware health from 400, Redfish from 600, custom from 1000 and added types from
''' 2000. Inside a block, a member without a value counts on from the one before it, so its number
''' depends on where it stands. The legacy names further down reuse these numbers instead of adding
''' new ones, so several names can stand for one value.
''' </summary>
Public Enum MonitorType
  ''' <summary>
  ''' Local resource block: Memory is 1 and GlobalServiceMonitor ends it at 8, and nothing from 9 to
  ''' 49 is used.
  ''' </summary>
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

  ''' <summary>
  ''' The service block runs from 80 to 93 (FileLastModified). Two members added after
  ''' FileLastModified without values would give the second one 95, the same as DHCPScopeMon,
  ''' because Visual Basic accepts duplicate enum values without complaint.
  ''' </summary>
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

  ''' <summary>
  ''' The certificate block covers 100 to 102, and HTTPJSONMon at 110 leaves 103 to 109 unused.
  ''' </summary>
  HTTPSCertMon = 100
  LDAPSCertMon
  SMTPSCertMon

  HTTPJSONMon = 110

  WIFICTRLStatusMon = 150
  WIFIAPStatusMon = 160

  ''' <summary>
  ''' VMware block: VMClusterStatusMon is 301 and VMDatacenterStatusMon is 302.
  ''' </summary>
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

  ''' <summary>
  ''' Custom is 1000 and CustomCommandLine is 1001; the aliases CommandLine and WMI_Commandline
  ''' further down map to 1001.
  ''' </summary>
  Custom = 1000
  CustomCommandLine


  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Proccessor = CPU
  ''' <summary>
  ''' Every alias sets its value explicitly, so none of them shifts the numbering. TCP and TCPPORT
  ''' are both 80, and [Enum].Parse of either name yields TCPMon. Because values repeat, turning a
  ''' value back into a name may give any of its names, so compare values, not names. In a Select
  ''' Case, a Case for an alias placed after a Case for its target never runs.
  ''' </summary>
  CPUMonitor = CPU
  SNMPCPUTotal = CPU
  WMI_CPU = CPU
  MemoryMon = Memory
  WMI_Memory = Memory
  DiskSpace = Storage
  STORAGEMONITOR = Storage
  WMI_Storage = Storage
  HWStorage = Storage
  WMI_Processes = Process
  SNMP_Process = Process
  PROCESSMONITOR = Process
  WMI_ProcessCount = ProcessCount
  VirtualMemoryMon = VirtualMemory
  WMI_Virtual_Memory = VirtualMemory
  SWAP = VirtualMemory
  WindowsService = ServiceMonitor
  WMI_WindowsService = ServiceMonitor
  WMIPERF_WindowsService = ServiceMonitor
  WMI_WindowsServices = GlobalServiceMonitor
  TCP = TCPMon
  TCPPORT = TCPMon
  HTTP = HTTPMon
  HTTPGet = HTTPMon
  HttpGetURL = HTTPMon
  WebPage = HTTPMon
  HTTPS = HTTPSMon
  HttpsGetURL = HTTPSMon
  SecureWebPage = HTTPSMon
  Pop3 = POP3Mon
  LDAP = LDAPMon
  LDAP_NEW = LDAPMon
  ICMP = ICMPMon
  WebPage_ICMP = ICMPMon
  ftp = FTPMon
  FtpFileTransfer = FTPMon
  WMI_FileCount = FileCountMon
  WMIPERF_FileCount = FileCountMon
  FILECOUNTMONITOR = FileCountMon
  NTFILECOUNTFUNC = FileCountMon
  FileExist = FileExistMon
  WMI_FileExist = FileExistMon
  WMIPERF_FileLastModified = FileLastModified
  File_Last_Modified = FileLastModified
  DHCPMONITOR = DHCPScopeMon
  DHCP_Scope = DHCPScopeMon
  DHCP_Agent_Windows = DHCPScopeMon
  PowerShellWindowsDHCP = DHCPScopeMon
  PowershellDHCP_UsagePercent = DHCPScopeMon
  DHCPFAILOVERSTATUS = DHCPFailoverStatusMon
  DHCP_Failover_Status_Windows = DHCPFailoverStatusMon
  PowerShellFailoverStatus = DHCPFailoverStatusMon
  PowershellDHCPServerFailoverStatus = DHCPFailoverStatusMon
  HTTPSCertificate = HTTPSCertMon
  HTTPS_Certificate_Expiry_Date = HTTPSCertMon
  HttpsCertificateCheck = HTTPSCertMon
  HTTPS_SSL = HTTPSCertMon
  WebPageJSON = HTTPJSONMon
  VMware_HardwareHealthStatus = VMHostHardwareHealthStatusMon
  SNMP_Hardware_CPU = HWHCPUMon
  Lenovo_BMC_HW_Processor = HWHCPUMon
  SNMP_HW_Lenovo_CPU = HWHCPUMon
  SNMP_Hardware_MEM = HWHMemMon
  HW_Memory = HWHMemMon
  SNMP_Poller_HW_IDRAC_Memory = HWHMemMon
  IBM_IMM_Memory = HWHMemMon
  Lenovo_BMC_HW_Memory = HWHMemMon
  monHWH_Lenovo_BMC_MEM = HWHMemMon
  TYPE_MemoryHealth = HWHMemMon
  SNMP_Hardware_FAN = HWHFanMon
  HWFan = HWHFanMon
  HW_FAN = HWHFanMon
  CISCO_FAN = HWHFanMon
  SNMP_Poller_HW_IDRAC_FAN = HWHFanMon
  IBM_IMM_FAN = HWHFanMon
  Lenovo_BMC_HW_PhysicalFAN = HWHFanMon
  monHWH_Lenovo_BMC_FAN = HWHFanMon
  TYPE_FANHealth = HWHFanMon
  SNMP_Hardware_PSU = HWHPSUMon
  HWHPSUMONITOR = HWHPSUMon
  HWPowerSupply = HWHPSUMon
  HW_PowerSupply = HWHPSUMon
  CISCO_PSU = HWHPSUMon
  SNMP_HW_Cisco_PSU = HWHPSUMon
  SNMP_Poller_HW_IDRAC_PSU = HWHPSUMon
  IBM_IMM_PSU = HWHPSUMon
  Lenovo_BMC_HW_PowerSupply = HWHPSUMon
  monHWH_Lenovo_BMC_PSU = HWHPSUMon
  TYPE_PSUHealth = HWHPSUMon
  SNMP_Hardware_DISK = HWHDiskMon
  HWHDISKMONITOR = HWHDiskMon
  HW_PhysicalDisk = HWHDiskMon
  SNMP_Poller_HW_IDRAC_Disk = HWHDiskMon
  IBM_IMM_Disk = HWHDiskMon
  Lenovo_BMC_HW_Disk = HWHDiskMon
  monHWH_Lenovo_BMC_DISK = HWHDiskMon
  TYPE_DiskHealth = HWHDiskMon
  SNMP_Hardware_Temp = HWHTempMon
  HWHTEMPMONITOR = HWHTempMon
  HW_Temp = HWHTempMon
  SNMP_Poller_HW_IDRAC_Temp = HWHTempMon
  IBM_IMM_Temp = HWHTempMon
  Lenovo_BMC_HW_Temp = HWHTempMon
  SNMP_HW_Lenovo_BMC_Temp = HWHTempMon
  TYPE_TemperatureHealth = HWHTempMon
  SNMP_Hardware_Voltage = HWHVoltageMon
  HW_Voltage = HWHVoltageMon
  SNMP_Poller_HW_IDRAC_Voltage = HWHVoltageMon
  IBM_IMM_Voltage = HWHVoltageMon
  monHWH_IBM_IMM_Voltage = HWHVoltageMon
  Lenovo_BMC_HW_Voltage = HWHVoltageMon
  SNMP_HW_Lenovo_BMC_Voltage = HWHVoltageMon
  CommandLine = CustomCommandLine
  WMI_Commandline = CustomCommandLine
  WMI_Custom = Custom

  ''' <summary>
  ''' Monitor and data bucket types the server code adds; they count up from 2000.
  ''' </summary>
  OID = 2000
  ''' <summary>
  ''' SNMP is 2001 and the run ends with StorageTable at 2049. Inserting a member inside this run
  ''' shifts every later one: one placed before SNMP would move StorageTable to 2050, so a type kept
  ''' as a number would then read as a different type.
  ''' </summary>
  SNMP
  SNMPInt
  SnmpOnChange
  SNMP_Custom
  CUSTOMSNMP
  CUSTOMMONITORIP
  PROCESSSTATUS
  SNMP_Application
  SNMP_HW_MemoySensor
  Pingincoming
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
  SNMPHostStorage
  SNMPWindowsCPU
  SNMPWindowsMemory
  ServicesInstallState
  TOTALDHCPADDR
  DHCP_Database_Size
  DNS_Monitor
  DNS_NSLookupDomain
  HttpContentCompare
  WebPageDownload
  WebPageDownload_2
  VMware_Storage
  OPC
  HWHealth
  HWHealthText
  StorageTable
  ''' <summary>
  ''' This is an alias of VMware_Storage, 2045. It sits after StorageTable so the run is not
  ''' restarted; a member added below it without a value would get 2046 and equal OPC.
  ''' </summary>
  VMWareDsUsedSpace = VMware_Storage
End Enum
