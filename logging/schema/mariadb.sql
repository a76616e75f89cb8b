-- MariaDB schema of the logging database, made from the tables and columns that the MYSQL branch
-- of LogDB (logging) reads and writes. Load it with: mysql < mariadb.sql
-- Addresses (device, srcip, dstip) are INET_ATON numbers; times are Unix epoch seconds.
-- MariaDB needs lower_case_table_names = 1: the code names tables in mixed case.
-- Columns default to 0 or an empty string, because the readers convert column values without NULL checks.
CREATE DATABASE IF NOT EXISTS `logging`;
USE `logging`;

CREATE TABLE IF NOT EXISTS `ad_audit_connection` (
  `id` CHAR(36) NOT NULL DEFAULT (UUID()),
  `name` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT '',
  `credentialid` VARCHAR(64) NULL DEFAULT '',
  `networkagentid` VARCHAR(255) NULL DEFAULT '',
  `basedn` VARCHAR(255) NULL DEFAULT '',
  `hostnames` TEXT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `alerteventcol` (
  `alertid` VARCHAR(64) NULL DEFAULT '',
  `eventid` VARCHAR(64) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `alerts` (
  `alertid` VARCHAR(64) NULL DEFAULT '',
  `resolution` BIGINT NULL DEFAULT 0,
  `timemodified` BIGINT NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `alertcount` BIGINT NULL DEFAULT 0,
  `alertsource` VARCHAR(255) NULL DEFAULT '',
  `timelastevent` BIGINT NULL DEFAULT 0,
  `timeresolved` BIGINT NULL DEFAULT 0,
  `modifiedby` VARCHAR(255) NULL DEFAULT '',
  `alertname` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT '',
  `resolvedby` VARCHAR(255) NULL DEFAULT '',
  `severity` BIGINT NULL DEFAULT 0,
  `timecreated` BIGINT NULL DEFAULT 0,
  `timecollected` BIGINT NULL DEFAULT 0,
  `timefirstevent` BIGINT NULL DEFAULT 0,
  `historycreated` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `alertview` (
  `id` BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `name` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT '',
  `sqlstring` TEXT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `asset_hw_computersystem` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `domain` VARCHAR(255) NULL DEFAULT '',
  `model` VARCHAR(255) NULL DEFAULT '',
  `manufacturer` VARCHAR(255) NULL DEFAULT '',
  `logicalprocessors` BIGINT NULL DEFAULT 0,
  `processorcores` BIGINT NULL DEFAULT 0,
  `physicalmemory` BIGINT NULL DEFAULT 0,
  `domainrole` BIGINT NULL DEFAULT 0
);

-- Add_Asset_HW_EntityPhysical writes the short names, the readers read the entphysical* names.
CREATE TABLE IF NOT EXISTS `asset_hw_entityphysical` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `entindex` BIGINT NULL DEFAULT 0,
  `entphysicalindex` BIGINT AS (`physicalindex`) VIRTUAL,
  `entphysicaldescr` TEXT AS (`description`) VIRTUAL,
  `entphysicalvendortype` VARCHAR(255) AS (`vendortype`) VIRTUAL,
  `physicalindex` BIGINT NULL DEFAULT 0,
  `entphysicalcontainedin` BIGINT AS (`containedin`) VIRTUAL,
  `entphysicalclass` BIGINT AS (`class`) VIRTUAL,
  `entphysicalparentrelpos` BIGINT AS (`parentrelpos`) VIRTUAL,
  `description` TEXT NULL DEFAULT '',
  `entphysicalname` VARCHAR(255) AS (`name`) VIRTUAL,
  `entphysicalhardwarerev` VARCHAR(255) AS (`hardwarerev`) VIRTUAL,
  `entphysicalfirmwarerev` VARCHAR(255) AS (`firmwarerev`) VIRTUAL,
  `vendortype` VARCHAR(255) NULL DEFAULT '',
  `entphysicalsoftwarerev` VARCHAR(255) AS (`softwarerev`) VIRTUAL,
  `entphysicalserialnum` VARCHAR(255) AS (`serialnumber`) VIRTUAL,
  `entphysicalmfgname` VARCHAR(255) AS (`mfgname`) VIRTUAL,
  `containedin` BIGINT NULL DEFAULT 0,
  `entphysicalmodelname` VARCHAR(255) AS (`modelname`) VIRTUAL,
  `entphysicalalias` VARCHAR(255) AS (`alias`) VIRTUAL,
  `entphysicalassetid` VARCHAR(255) AS (`assetid`) VIRTUAL,
  `class` BIGINT NULL DEFAULT 0,
  `entphysicalfru` BIGINT AS (`fru`) VIRTUAL,
  `parentrelpos` BIGINT NULL DEFAULT 0,
  `name` VARCHAR(255) NULL DEFAULT '',
  `hardwarerev` VARCHAR(255) NULL DEFAULT '',
  `firmwarerev` VARCHAR(255) NULL DEFAULT '',
  `softwarerev` VARCHAR(255) NULL DEFAULT '',
  `serialnumber` VARCHAR(255) NULL DEFAULT '',
  `mfgname` VARCHAR(255) NULL DEFAULT '',
  `modelname` VARCHAR(255) NULL DEFAULT '',
  `alias` VARCHAR(255) NULL DEFAULT '',
  `assetid` VARCHAR(255) NULL DEFAULT '',
  `fru` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `asset_hw_logicaldisk` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `totalsize` BIGINT NULL DEFAULT 0,
  `freespace` DOUBLE NULL DEFAULT 0,
  `usedspace` DOUBLE NULL DEFAULT 0,
  `filesystem` VARCHAR(255) NULL DEFAULT '',
  `mediatype` BIGINT NULL DEFAULT 0,
  `serialnumber` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `asset_hw_physicaldisk` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `size` BIGINT NULL DEFAULT 0,
  `description` TEXT NULL DEFAULT '',
  `serialnumber` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `asset_hw_processor` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT '',
  `datawidth` BIGINT NULL DEFAULT 0,
  `cores` BIGINT NULL DEFAULT 0,
  `clockspeed` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `asset_net_routetableipv4` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `destination` VARCHAR(255) NULL DEFAULT '',
  `mask` VARCHAR(255) NULL DEFAULT '',
  `gateway` VARCHAR(255) NULL DEFAULT '',
  `metric` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `asset_servicecontract` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `number` VARCHAR(255) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT '',
  `startdate` DATETIME NULL,
  `enddate` DATETIME NULL,
  `type` BIGINT NULL DEFAULT 0,
  `status` BIGINT NULL DEFAULT 0,
  `createdby` VARCHAR(255) NULL DEFAULT '',
  `renewdate` DATETIME NULL,
  `renewedby` VARCHAR(255) NULL DEFAULT '',
  `vendorid` VARCHAR(255) NULL DEFAULT '',
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `asset_servicecontract_device` (
  `serialnumber` VARCHAR(255) NULL DEFAULT '',
  `servicecontractid` VARCHAR(255) NULL DEFAULT '',
  `deviceid` VARCHAR(64) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `asset_sw_featurerole` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `roleid` BIGINT NULL DEFAULT 0,
  `rolename` VARCHAR(255) NULL DEFAULT '',
  `parentroleid` BIGINT NULL DEFAULT 0,
  `name` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `asset_sw_windowsservices` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `ipaddress` VARCHAR(255) NULL DEFAULT '',
  `displayname` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT '',
  `startmode` VARCHAR(255) NULL DEFAULT '',
  `state` BIGINT NULL DEFAULT 0,
  `processpath` TEXT NULL DEFAULT '',
  `username` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `availability` (
  `device` BIGINT NULL DEFAULT 0,
  `packetloss` BIGINT NULL DEFAULT 0,
  `timecollected` BIGINT NULL DEFAULT 0,
  `availmin` DOUBLE NULL DEFAULT 0,
  `availavg` DOUBLE NULL DEFAULT 0,
  `availmax` DOUBLE NULL DEFAULT 0,
  `availability` DOUBLE NULL DEFAULT 0,
  `maintenance` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `cpuperf` (
  `timecollected` BIGINT NULL DEFAULT 0,
  `value` DOUBLE NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `cpuid` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `credentials` (
  `credentialid` VARCHAR(64) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT '',
  `credentialtype` BIGINT NULL DEFAULT 0,
  `username` VARCHAR(255) NULL DEFAULT '',
  `password` VARCHAR(255) NULL DEFAULT '',
  `enablepassword` VARCHAR(255) NULL DEFAULT '',
  `readcommunity` VARCHAR(255) NULL DEFAULT '',
  `writecommunity` VARCHAR(255) NULL DEFAULT '',
  `protocolversion` BIGINT NULL DEFAULT 0,
  `domain` VARCHAR(255) NULL DEFAULT '',
  `port` BIGINT NULL DEFAULT 0,
  `timeout` BIGINT NULL DEFAULT 0,
  `authprotocol` VARCHAR(255) NULL DEFAULT '',
  `authpassword` VARCHAR(255) NULL DEFAULT '',
  `privprotocol` VARCHAR(255) NULL DEFAULT '',
  `privpassword` VARCHAR(255) NULL DEFAULT '',
  `contextname` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `devicegroups` (
  `description` TEXT NULL DEFAULT '',
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `devicetype` BIGINT NULL DEFAULT 0,
  `bindtodevicetype` BIGINT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `devices` (
  `ipaddress` VARCHAR(255) NULL DEFAULT '',
  `hostname` VARCHAR(255) NULL DEFAULT '',
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `active` BIGINT NULL DEFAULT 0,
  `devicevendor` VARCHAR(255) NULL DEFAULT '',
  `devicetype` BIGINT NULL DEFAULT 0,
  `devicegroup` BIGINT NULL DEFAULT 0,
  `status` BIGINT NULL DEFAULT 0,
  `description` TEXT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `devicetypes` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `devicetypename` VARCHAR(255) NULL DEFAULT '',
  `devicetype` BIGINT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `events` (
  `eventid` VARCHAR(64) NULL DEFAULT '',
  `datetime` BIGINT NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `logmessage` TEXT NULL DEFAULT '',
  `severity` BIGINT NULL DEFAULT 0,
  `facility` BIGINT NULL DEFAULT 0,
  `status` BIGINT NULL DEFAULT 0,
  `event` TEXT NULL DEFAULT '',
  `devicetype` VARCHAR(255) NULL DEFAULT '',
  `eventcount` BIGINT NULL DEFAULT 0,
  `childid` BIGINT NULL DEFAULT 0,
  `parentid` BIGINT NULL DEFAULT 0,
  `acktime` BIGINT NULL DEFAULT 0,
  `timecollected` BIGINT NULL DEFAULT 0,
  `ackuser` VARCHAR(255) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `msgid` VARCHAR(255) NULL DEFAULT '',
  `source` VARCHAR(255) NULL DEFAULT '',
  `category` VARCHAR(255) NULL DEFAULT '',
  `eventuser` VARCHAR(255) NULL DEFAULT '',
  `eventcode` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `ipaddresslocal` (
  `ipaddress` VARCHAR(255) NULL DEFAULT '',
  `dnsname` VARCHAR(255) NULL DEFAULT '',
  `macaddress` VARCHAR(255) NULL DEFAULT '',
  `inittime` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `ipnets` (
  `device` BIGINT NULL DEFAULT 0,
  `ipnetid` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `description` TEXT NULL DEFAULT '',
  `ipnetstart` BIGINT NULL DEFAULT 0,
  `ipnetend` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `lldp_interfaces` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `ifindex` BIGINT NULL DEFAULT 0,
  `portindex` BIGINT NULL DEFAULT 0,
  `portdescription` VARCHAR(255) NULL DEFAULT '',
  `devicesystem` VARCHAR(255) NULL DEFAULT '',
  `chassisid` VARCHAR(255) NULL DEFAULT '',
  `managementaddress` VARCHAR(255) NULL DEFAULT '',
  `discovertime` DATETIME NULL,
  `hostname` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `logfiles` (
  `device` BIGINT NULL DEFAULT 0,
  `filename` VARCHAR(255) NULL DEFAULT '',
  `md5` VARCHAR(255) NULL DEFAULT '',
  `archived` BIGINT NULL DEFAULT 0,
  `archivestatus` BIGINT NULL DEFAULT 0,
  `timearchivestart` BIGINT NULL DEFAULT 0,
  `timearchivestop` BIGINT NULL DEFAULT 0,
  `filepath` TEXT NULL DEFAULT '',
  `timecreated` BIGINT NULL DEFAULT 0,
  `archivefilepath` TEXT NULL DEFAULT '',
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `memperf` (
  `timecollected` BIGINT NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `used` DOUBLE NULL DEFAULT 0,
  `free` DOUBLE NULL DEFAULT 0,
  `largest` DOUBLE NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `monitorgroups` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `description` TEXT NULL DEFAULT '',
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `monitorlist` (
  `device` BIGINT NULL DEFAULT 0,
  `monitorgroupid` BIGINT NULL DEFAULT 0,
  `monitorid` BIGINT NULL DEFAULT 0,
  `monitortype` BIGINT NULL DEFAULT 0,
  `description` TEXT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `networkagent` (
  `id` BIGINT NULL DEFAULT 0,
  `uniqeid` VARCHAR(64) NULL DEFAULT '',
  `hostname` VARCHAR(255) NULL DEFAULT '',
  `lastactive` DATETIME NULL,
  `description` TEXT NULL DEFAULT '',
  `ipaddress` VARCHAR(255) NULL DEFAULT '',
  `active` BIGINT NULL DEFAULT 0,
  `state` BIGINT NULL DEFAULT 0,
  `macaddress` VARCHAR(255) NULL DEFAULT '',
  `timeadded` DATETIME NULL,
  `version` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `notificationlist` (
  `notificationlistid` VARCHAR(64) NULL DEFAULT '',
  `notificationid` VARCHAR(64) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `processperf` (
  `timecollected` BIGINT NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `id` BIGINT NULL DEFAULT 0,
  `cpuusage` DOUBLE NULL DEFAULT 0,
  `processid` BIGINT NULL DEFAULT 0,
  `memusage` DOUBLE NULL DEFAULT 0,
  `memusagepercent` DOUBLE NULL DEFAULT 0,
  `pagefileusage` DOUBLE NULL DEFAULT 0,
  `pagefileusagepercent` DOUBLE NULL DEFAULT 0,
  `virtualmemusage` DOUBLE NULL DEFAULT 0,
  `virtualmemusagepercent` DOUBLE NULL DEFAULT 0,
  `responsetime` BIGINT NULL DEFAULT 0,
  `loss` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `reportcollections` (
  `reporttoken` VARCHAR(64) NULL DEFAULT '',
  `reportcollectionname` VARCHAR(255) NULL DEFAULT '',
  `reportcollectiondescription` VARCHAR(255) NULL DEFAULT '',
  `checkedin` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `reportfiles` (
  `reportid` VARCHAR(64) NULL DEFAULT '',
  `reporttype` BIGINT NULL DEFAULT 0,
  `timecollected` BIGINT NULL DEFAULT 0,
  `reportdescription` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `resolutiontypes` (
  `resolution` BIGINT NULL DEFAULT 0,
  `resolutionname` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `serverstatistics` (
  `datetime` BIGINT NULL DEFAULT 0,
  `serverid` VARCHAR(255) NULL DEFAULT '',
  `stattype` BIGINT NULL DEFAULT 0,
  `statdata` TEXT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `severitytypes` (
  `severity` BIGINT NULL DEFAULT 0,
  `severityname` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `snmpdata` (
  `timecollected` BIGINT NULL DEFAULT 0,
  `loss` BIGINT NULL DEFAULT 0,
  `id` BIGINT NULL DEFAULT 0,
  `avgval` DOUBLE NULL DEFAULT 0,
  `minval` DOUBLE NULL DEFAULT 0,
  `maxval` DOUBLE NULL DEFAULT 0,
  `valuestr` TEXT NULL DEFAULT '',
  `response` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `snmpinterfaces` (
  `device` BIGINT NULL DEFAULT 0,
  `ifname` VARCHAR(255) NULL DEFAULT '',
  `nodeid` BIGINT NULL DEFAULT 0,
  `ifdescr` VARCHAR(255) NULL DEFAULT '',
  `ifalias` VARCHAR(255) NULL DEFAULT '',
  `iftype` BIGINT NULL DEFAULT 0,
  `ifmtu` BIGINT NULL DEFAULT 0,
  `interfacetype` BIGINT NULL DEFAULT 0,
  `ifspeed` BIGINT NULL DEFAULT 0,
  `ifphysaddress` VARCHAR(255) NULL DEFAULT '',
  `ifadminstatus` BIGINT NULL DEFAULT 0,
  `ifoperstatus` BIGINT NULL DEFAULT 0,
  `iflastchange` BIGINT NULL DEFAULT 0,
  `statusseverity` BIGINT NULL DEFAULT 0,
  `statustext` TEXT NULL DEFAULT '',
  `collectstats` BIGINT NULL DEFAULT 0,
  `ifinbps` DOUBLE NULL DEFAULT 0,
  `ifoutbps` DOUBLE NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `snmpinterfacetraffic` (
  `timecollected` BIGINT NULL DEFAULT 0,
  `interfaceid` BIGINT NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `ifinbps` DOUBLE NULL DEFAULT 0,
  `ifoutbps` DOUBLE NULL DEFAULT 0,
  `ifinoctets` BIGINT NULL DEFAULT 0,
  `ifoutoctets` BIGINT NULL DEFAULT 0,
  `interfacetype` BIGINT NULL DEFAULT 0,
  `ifinucastpkts` BIGINT NULL DEFAULT 0,
  `ifinnucastpkts` BIGINT NULL DEFAULT 0,
  `ifindiscards` BIGINT NULL DEFAULT 0,
  `ifinerrors` BIGINT NULL DEFAULT 0,
  `ifinunknownprotos` BIGINT NULL DEFAULT 0,
  `ifoutucastpkts` BIGINT NULL DEFAULT 0,
  `ifoutnucastpkts` BIGINT NULL DEFAULT 0,
  `ifoutdiscards` BIGINT NULL DEFAULT 0,
  `ifouterrors` BIGINT NULL DEFAULT 0,
  `ifoutqlen` BIGINT NULL DEFAULT 0,
  `loss` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `snmpinterfacevlan` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `ifindex` BIGINT NULL DEFAULT 0,
  `vlan` BIGINT NULL DEFAULT 0,
  `vlantype` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `snmpmonitors` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `wql` TEXT NULL DEFAULT '',
  `statustext` TEXT NULL DEFAULT '',
  `device` BIGINT NULL DEFAULT 0,
  `oid` VARCHAR(255) NULL DEFAULT '',
  `statusseverity` BIGINT NULL DEFAULT 0,
  `description` TEXT NULL DEFAULT '',
  `active` BIGINT NULL DEFAULT 0,
  `interval` BIGINT NULL DEFAULT 0,
  `legend` VARCHAR(255) NULL DEFAULT '',
  `datatype` BIGINT NULL DEFAULT 0,
  `enablethreshold` BIGINT NULL DEFAULT 0,
  `lastvalue` DOUBLE NULL DEFAULT 0,
  `thresholdvalue` DOUBLE NULL DEFAULT 0,
  `thresholdchecktype` BIGINT NULL DEFAULT 0,
  `thresholdalarmcount` BIGINT NULL DEFAULT 0,
  `enableclearthreshold` BIGINT NULL DEFAULT 0,
  `clearthresholdvalue` DOUBLE NULL DEFAULT 0,
  `alertseveritylevel` BIGINT NULL DEFAULT 0,
  `lasttextvalue` TEXT NULL DEFAULT '',
  `monitortype` BIGINT NULL DEFAULT 0,
  `thresholdstrvalue` TEXT NULL DEFAULT '',
  `monitoragent` BIGINT NULL DEFAULT 0,
  `clearthresholdstrvalue` TEXT NULL DEFAULT '',
  `enablenotification` BIGINT NULL DEFAULT 0,
  `notificationlistid` VARCHAR(64) NULL DEFAULT '',
  `valuescale` DOUBLE NULL DEFAULT 0,
  `valuescaletype` BIGINT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `srcdsteventcol` (
  `srcdstid` VARCHAR(64) NULL DEFAULT '',
  `eventid` VARCHAR(64) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `srcdstforensics` (
  `eventid` VARCHAR(64) NULL DEFAULT '',
  `timecollected` BIGINT NULL DEFAULT 0,
  `eventtag` VARCHAR(255) NULL DEFAULT '',
  `device` BIGINT NULL DEFAULT 0,
  `devicetype` VARCHAR(255) NULL DEFAULT '',
  `srcip` BIGINT NULL DEFAULT 0,
  `srcport` BIGINT NULL DEFAULT 0,
  `dstip` BIGINT NULL DEFAULT 0,
  `dstport` BIGINT NULL DEFAULT 0,
  `protocol` VARCHAR(255) NULL DEFAULT '',
  `ack` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `srcdststats` (
  `timecollected` BIGINT NULL DEFAULT 0,
  `timestarted` BIGINT NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `eventtag` VARCHAR(255) NULL DEFAULT '',
  `devicetype` VARCHAR(255) NULL DEFAULT '',
  `srcip` BIGINT NULL DEFAULT 0,
  `srcport` BIGINT NULL DEFAULT 0,
  `dstip` BIGINT NULL DEFAULT 0,
  `dstport` BIGINT NULL DEFAULT 0,
  `sendbytes` BIGINT NULL DEFAULT 0,
  `recvbytes` BIGINT NULL DEFAULT 0,
  `totalbytes` BIGINT NULL DEFAULT 0,
  `totaltime` BIGINT NULL DEFAULT 0,
  `reason` TEXT NULL DEFAULT '',
  `protocol` VARCHAR(255) NULL DEFAULT '',
  `user` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `storageperf` (
  `timecollected` BIGINT NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `id` BIGINT NULL DEFAULT 0,
  `totalstorage` DOUBLE NULL DEFAULT 0,
  `usedstorage` DOUBLE NULL DEFAULT 0,
  `freestorage` DOUBLE NULL DEFAULT 0,
  `loss` BIGINT NULL DEFAULT 0,
  `percentfree` DOUBLE NULL DEFAULT 0,
  `percentused` DOUBLE NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `tags` (
  `tagid` CHAR(36) NOT NULL DEFAULT (UUID()),
  `tagname` VARCHAR(255) NULL DEFAULT '',
  `tagdescription` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `tags_deviceid` (
  `tagid` VARCHAR(64) NULL DEFAULT '',
  `deviceid` VARCHAR(64) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `tags_monitors` (
  `tagid` VARCHAR(64) NULL DEFAULT '',
  `monitorid` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `tags_networkinterfaces` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `tagid` VARCHAR(64) NULL DEFAULT '',
  `nodeid` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `updatepaths` (
  `path` TEXT NULL DEFAULT '',
  `id` VARCHAR(64) NULL DEFAULT NULL,
  `pathtype` BIGINT NULL DEFAULT 0,
  `description` TEXT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `userroles` (
  `role` BIGINT NULL DEFAULT 0,
  `roledescription` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `users` (
  `username` VARCHAR(255) NULL DEFAULT '',
  `password` VARCHAR(255) NULL DEFAULT '',
  `userid` INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  `firstname` VARCHAR(255) NULL DEFAULT '',
  `changepassword` BIGINT NULL DEFAULT 0,
  `lastname` VARCHAR(255) NULL DEFAULT '',
  `role` BIGINT NULL DEFAULT 0,
  `email` VARCHAR(255) NULL DEFAULT '',
  `mobilenr` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `virtualmemperf` (
  `timecollected` BIGINT NULL DEFAULT 0,
  `device` BIGINT NULL DEFAULT 0,
  `virtualmemused` BIGINT NULL DEFAULT 0,
  `virtualmemfree` BIGINT NULL DEFAULT 0,
  `virtualmemlargest` DOUBLE NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `vminfrastructureconfiguration` (
  `vminfrastructureid` VARCHAR(64) NULL DEFAULT '',
  `hostname` VARCHAR(255) NULL DEFAULT '',
  `credentialid` VARCHAR(64) NULL DEFAULT '',
  `vminfrastructuretype` BIGINT NULL DEFAULT 0,
  `description` TEXT NULL DEFAULT '',
  `enabled` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `vminfrastructuredatastore` (
  `vminfrastructureid` VARCHAR(64) NULL DEFAULT '',
  `vmmoref` VARCHAR(255) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `totalstorage` DOUBLE NULL DEFAULT 0,
  `freestorage` DOUBLE NULL DEFAULT 0,
  `usedstorage` DOUBLE NULL DEFAULT 0,
  `datastoretype` VARCHAR(255) NULL DEFAULT '',
  `version` BIGINT NULL DEFAULT 0,
  `datastoreurl` VARCHAR(255) NULL DEFAULT '',
  `accessable` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `vminfrastructuredevice` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `vminfrastructureid` VARCHAR(64) NULL DEFAULT '',
  `vminstanceuuid` VARCHAR(64) NULL DEFAULT '',
  `markedfordelete` BIGINT NULL DEFAULT 0,
  `credentialid` VARCHAR(64) NULL DEFAULT '',
  `powerstate` VARCHAR(255) NULL DEFAULT '',
  `gueststate` VARCHAR(255) NULL DEFAULT '',
  `guesttoolsstate` BIGINT NULL DEFAULT 0,
  `hostname` VARCHAR(255) NULL DEFAULT '',
  `guesttoolsversion` VARCHAR(255) NULL DEFAULT '',
  `snapshotstate` BIGINT NULL DEFAULT 0,
  `guesthwversion` BIGINT NULL DEFAULT 0,
  `ipaddresses` TEXT NULL DEFAULT '',
  `runningos` VARCHAR(255) NULL DEFAULT '',
  `numcpu` BIGINT NULL DEFAULT 0,
  `configuredos` VARCHAR(255) NULL DEFAULT '',
  `vmpath` TEXT NULL DEFAULT '',
  `memorymb` BIGINT NULL DEFAULT 0,
  `name` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `vminfrastructuredeviceguestnic` (
  `vminfrastructureid` VARCHAR(64) NULL DEFAULT '',
  `vminstanceuuid` VARCHAR(64) NULL DEFAULT '',
  `name` VARCHAR(255) NULL DEFAULT '',
  `id` BIGINT NULL DEFAULT 0,
  `connected` BIGINT NULL DEFAULT 0,
  `ipaddress` VARCHAR(255) NULL DEFAULT '',
  `ipv6address` VARCHAR(255) NULL DEFAULT '',
  `macaddress` VARCHAR(255) NULL DEFAULT '',
  `networkname` VARCHAR(255) NULL DEFAULT '',
  `nictype` VARCHAR(255) NULL DEFAULT '',
  `switchport` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `vminfrastructurehost` (
  `deviceid` VARCHAR(64) NULL DEFAULT '',
  `vminfrastructureid` VARCHAR(64) NULL DEFAULT '',
  `vminstanceuuid` VARCHAR(64) NULL DEFAULT '',
  `hostname` VARCHAR(255) NULL DEFAULT '',
  `powerstate` VARCHAR(255) NULL DEFAULT '',
  `hoststate` VARCHAR(255) NULL DEFAULT '',
  `hostversion` VARCHAR(255) NULL DEFAULT '',
  `ipaddress` VARCHAR(255) NULL DEFAULT '',
  `productname` VARCHAR(255) NULL DEFAULT '',
  `productversion` VARCHAR(255) NULL DEFAULT '',
  `productbuild` VARCHAR(255) NULL DEFAULT '',
  `cpucount` BIGINT NULL DEFAULT 0,
  `cpucores` BIGINT NULL DEFAULT 0,
  `cpumhz` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `vminfrastructurenetwork` (
  `vminfrastructureid` VARCHAR(64) NULL DEFAULT '',
  `vmmoref` VARCHAR(255) NULL DEFAULT '',
  `networkname` VARCHAR(255) NULL DEFAULT '',
  `switchtype` VARCHAR(255) NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS `vminfrastructuresnapshot` (
  `vminfrastructureid` VARCHAR(64) NULL DEFAULT '',
  `vmmoref` VARCHAR(255) NULL DEFAULT '',
  `vmuuid` VARCHAR(255) NULL DEFAULT '',
  `snapshotname` VARCHAR(255) NULL DEFAULT '',
  `description` TEXT NULL DEFAULT '',
  `createtime` BIGINT NULL DEFAULT 0,
  `vmparentsnapshotmoref` VARCHAR(255) NULL DEFAULT '',
  `vmname` VARCHAR(255) NULL DEFAULT '',
  `state` VARCHAR(255) NULL DEFAULT '',
  `id` BIGINT NULL DEFAULT 0,
  `size` BIGINT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `archive_srcdststats` LIKE `srcdststats`;

-- One row of today's counts; UpdateDServerStatistics (scheduled getstatistics) rewrites it.
CREATE TABLE IF NOT EXISTS `statisticstoday` (
  `Alertstoday` BIGINT NULL DEFAULT 0,
  `ClosedAlertsToday` BIGINT NULL DEFAULT 0,
  `OpenAlerts` BIGINT NULL DEFAULT 0,
  `StatsToday` BIGINT NULL DEFAULT 0,
  `ForensicsToday` BIGINT NULL DEFAULT 0
);

INSERT INTO `severitytypes` (`severity`, `severityname`)
SELECT * FROM (SELECT 0, 'Emergency' UNION ALL SELECT 1, 'Alert' UNION ALL SELECT 2, 'Critical' UNION ALL SELECT 3, 'Error'
  UNION ALL SELECT 4, 'Warning' UNION ALL SELECT 5, 'Notice' UNION ALL SELECT 6, 'Informational' UNION ALL SELECT 7, 'Debug') AS s
WHERE NOT EXISTS (SELECT 1 FROM `severitytypes`);

INSERT INTO `resolutiontypes` (`resolution`, `resolutionname`)
SELECT * FROM (SELECT 0, 'Open' UNION ALL SELECT 255, 'Resolved') AS r
WHERE NOT EXISTS (SELECT 1 FROM `resolutiontypes`);

INSERT INTO `statisticstoday` (`Alertstoday`)
SELECT 0 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM `statisticstoday`);

INSERT INTO `userroles` (`role`, `roledescription`)
SELECT * FROM (SELECT 0, 'Administrator' UNION ALL SELECT 1, 'User' UNION ALL SELECT 2, 'ReportUser') AS u
WHERE NOT EXISTS (SELECT 1 FROM `userroles`);
