-- MariaDB schema of the logging database, made from the tables and columns that the MYSQL branch
-- of LogDB (005_logging) reads and writes. Load it with: mysql < mariadb.sql
-- Addresses (device, srcip, dstip) are INET_ATON numbers; times are Unix epoch seconds.
-- MariaDB needs lower_case_table_names = 1: the code names tables in mixed case.
CREATE DATABASE IF NOT EXISTS `logging`;
USE `logging`;

CREATE TABLE IF NOT EXISTS `ad_audit_connection` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `name` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `credentialid` VARCHAR(64) NULL,
  `networkagentid` VARCHAR(255) NULL,
  `basedn` VARCHAR(255) NULL,
  `hostnames` TEXT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `alerteventcol` (
  `alertid` VARCHAR(64) NULL,
  `eventid` VARCHAR(64) NULL
);

CREATE TABLE IF NOT EXISTS `alerts` (
  `alertid` VARCHAR(64) NULL,
  `resolution` BIGINT NULL,
  `timemodified` BIGINT NULL,
  `device` BIGINT NULL,
  `alertcount` BIGINT NULL,
  `alertsource` VARCHAR(255) NULL,
  `timelastevent` BIGINT NULL,
  `timeresolved` BIGINT NULL,
  `modifiedby` VARCHAR(255) NULL,
  `alertname` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `resolvedby` VARCHAR(255) NULL,
  `severity` BIGINT NULL,
  `timecreated` BIGINT NULL,
  `timecollected` BIGINT NULL,
  `timefirstevent` BIGINT NULL,
  `historycreated` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `alertview` (
  `name` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `sqlstring` TEXT NULL
);

CREATE TABLE IF NOT EXISTS `asset_hw_computersystem` (
  `deviceid` VARCHAR(64) NULL,
  `name` VARCHAR(255) NULL,
  `domain` VARCHAR(255) NULL,
  `model` VARCHAR(255) NULL,
  `manufacturer` VARCHAR(255) NULL,
  `logicalprocessors` BIGINT NULL,
  `processorcores` BIGINT NULL,
  `physicalmemory` BIGINT NULL,
  `domainrole` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `asset_hw_entityphysical` (
  `deviceid` VARCHAR(64) NULL,
  `entindex` BIGINT NULL,
  `entphysicalindex` BIGINT NULL,
  `entphysicaldescr` TEXT NULL,
  `entphysicalvendortype` BIGINT NULL,
  `physicalindex` BIGINT NULL,
  `entphysicalcontainedin` BIGINT NULL,
  `entphysicalclass` BIGINT NULL,
  `entphysicalparentrelpos` BIGINT NULL,
  `description` TEXT NULL,
  `entphysicalname` VARCHAR(255) NULL,
  `entphysicalhardwarerev` VARCHAR(255) NULL,
  `entphysicalfirmwarerev` VARCHAR(255) NULL,
  `vendortype` BIGINT NULL,
  `entphysicalsoftwarerev` VARCHAR(255) NULL,
  `entphysicalserialnum` VARCHAR(255) NULL,
  `entphysicalmfgname` VARCHAR(255) NULL,
  `containedin` BIGINT NULL,
  `entphysicalmodelname` VARCHAR(255) NULL,
  `entphysicalalias` VARCHAR(255) NULL,
  `entphysicalassetid` VARCHAR(255) NULL,
  `class` BIGINT NULL,
  `entphysicalfru` BIGINT NULL,
  `parentrelpos` BIGINT NULL,
  `name` VARCHAR(255) NULL,
  `hardwarerev` VARCHAR(255) NULL,
  `firmwarerev` VARCHAR(255) NULL,
  `softwarerev` VARCHAR(255) NULL,
  `serialnumber` VARCHAR(255) NULL,
  `mfgname` VARCHAR(255) NULL,
  `modelname` VARCHAR(255) NULL,
  `alias` VARCHAR(255) NULL,
  `assetid` VARCHAR(255) NULL,
  `fru` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `asset_hw_logicaldisk` (
  `deviceid` VARCHAR(64) NULL,
  `name` VARCHAR(255) NULL,
  `totalsize` BIGINT NULL,
  `freespace` DOUBLE NULL,
  `usedspace` DOUBLE NULL,
  `filesystem` VARCHAR(255) NULL,
  `mediatype` BIGINT NULL,
  `serialnumber` VARCHAR(255) NULL,
  `description` TEXT NULL
);

CREATE TABLE IF NOT EXISTS `asset_hw_physicaldisk` (
  `deviceid` VARCHAR(64) NULL,
  `name` VARCHAR(255) NULL,
  `size` BIGINT NULL,
  `description` TEXT NULL,
  `serialnumber` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `asset_hw_processor` (
  `deviceid` VARCHAR(64) NULL,
  `name` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `datawidth` BIGINT NULL,
  `cores` BIGINT NULL,
  `clockspeed` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `asset_servicecontract` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `number` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `startdate` DATETIME NULL,
  `enddate` DATETIME NULL,
  `type` BIGINT NULL,
  `status` BIGINT NULL,
  `createdby` VARCHAR(255) NULL,
  `renewdate` DATETIME NULL,
  `renewedby` VARCHAR(255) NULL,
  `vendorid` VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `asset_servicecontract_device` (
  `serialnumber` VARCHAR(255) NULL,
  `servicecontractid` VARCHAR(255) NULL,
  `deviceid` VARCHAR(64) NULL
);

CREATE TABLE IF NOT EXISTS `asset_sw_featurerole` (
  `deviceid` VARCHAR(64) NULL,
  `roleid` BIGINT NULL,
  `rolename` VARCHAR(255) NULL,
  `parentroleid` BIGINT NULL,
  `name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `asset_sw_windowsservices` (
  `deviceid` VARCHAR(64) NULL,
  `name` VARCHAR(255) NULL,
  `ipaddress` VARCHAR(255) NULL,
  `displayname` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `startmode` VARCHAR(255) NULL,
  `state` BIGINT NULL,
  `processpath` TEXT NULL,
  `username` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `cpuperf` (
  `timecollected` BIGINT NULL,
  `value` DOUBLE NULL,
  `device` BIGINT NULL,
  `cpuid` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `credentials` (
  `credentialid` VARCHAR(64) NULL,
  `name` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `credentialtype` BIGINT NULL,
  `username` VARCHAR(255) NULL,
  `password` VARCHAR(255) NULL,
  `enablepassword` BIGINT NULL,
  `readcommunity` VARCHAR(255) NULL,
  `writecommunity` VARCHAR(255) NULL,
  `protocolversion` BIGINT NULL,
  `domain` VARCHAR(255) NULL,
  `port` BIGINT NULL,
  `timeout` BIGINT NULL,
  `authprotocol` VARCHAR(255) NULL,
  `authpassword` VARCHAR(255) NULL,
  `privprotocol` VARCHAR(255) NULL,
  `privpassword` VARCHAR(255) NULL,
  `contextname` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `devicegroups` (
  `description` TEXT NULL,
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `devicetype` BIGINT NULL,
  `bindtodevicetype` BIGINT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `devices` (
  `ipaddress` VARCHAR(255) NULL,
  `hostname` VARCHAR(255) NULL,
  `deviceid` VARCHAR(64) NULL,
  `active` BIGINT NULL,
  `devicevendor` VARCHAR(255) NULL,
  `devicetype` BIGINT NULL,
  `devicegroup` BIGINT NULL,
  `status` BIGINT NULL,
  `description` TEXT NULL
);

CREATE TABLE IF NOT EXISTS `devicetypes` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `devicetypename` VARCHAR(255) NULL,
  `devicetype` BIGINT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `events` (
  `eventid` VARCHAR(64) NULL,
  `datetime` BIGINT NULL,
  `device` BIGINT NULL,
  `logmessage` TEXT NULL,
  `severity` BIGINT NULL,
  `facility` BIGINT NULL,
  `status` BIGINT NULL,
  `event` TEXT NULL,
  `devicetype` VARCHAR(255) NULL,
  `eventcount` BIGINT NULL,
  `childid` BIGINT NULL,
  `parentid` BIGINT NULL,
  `acktime` BIGINT NULL,
  `timecollected` BIGINT NULL,
  `ackuser` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  `msgid` VARCHAR(255) NULL,
  `source` VARCHAR(255) NULL,
  `category` VARCHAR(255) NULL,
  `eventuser` VARCHAR(255) NULL,
  `eventcode` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `ipaddresslocal` (
  `ipaddress` VARCHAR(255) NULL,
  `dnsname` VARCHAR(255) NULL,
  `macaddress` VARCHAR(255) NULL,
  `inittime` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `ipnets` (
  `device` BIGINT NULL,
  `ipnetid` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `ipnetstart` BIGINT NULL,
  `ipnetend` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `lldp_interfaces` (
  `deviceid` VARCHAR(64) NULL,
  `ifindex` BIGINT NULL,
  `portindex` BIGINT NULL,
  `portdescription` VARCHAR(255) NULL,
  `devicesystem` VARCHAR(255) NULL,
  `chassisid` VARCHAR(255) NULL,
  `managementaddress` VARCHAR(255) NULL,
  `discovertime` DATETIME NULL,
  `hostname` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `logfiles` (
  `device` BIGINT NULL,
  `filename` VARCHAR(255) NULL,
  `md5` VARCHAR(255) NULL,
  `archived` BIGINT NULL,
  `archivestatus` BIGINT NULL,
  `timearchivestart` BIGINT NULL,
  `timearchivestop` BIGINT NULL,
  `filepath` TEXT NULL,
  `timecreated` BIGINT NULL,
  `archivefilepath` TEXT NULL
);

CREATE TABLE IF NOT EXISTS `memperf` (
  `timecollected` BIGINT NULL,
  `device` BIGINT NULL,
  `used` DOUBLE NULL,
  `free` DOUBLE NULL,
  `largest` DOUBLE NULL
);

CREATE TABLE IF NOT EXISTS `monitorgroups` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `description` TEXT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `monitorlist` (
  `device` BIGINT NULL,
  `monitorgroupid` BIGINT NULL,
  `monitorid` BIGINT NULL,
  `monitortype` BIGINT NULL,
  `description` TEXT NULL
);

CREATE TABLE IF NOT EXISTS `networkagent` (
  `id` BIGINT NULL,
  `uniqeid` VARCHAR(64) NULL,
  `hostname` VARCHAR(255) NULL,
  `lastactive` DATETIME NULL,
  `description` TEXT NULL,
  `ipaddress` VARCHAR(255) NULL,
  `active` BIGINT NULL,
  `state` BIGINT NULL,
  `macaddress` VARCHAR(255) NULL,
  `timeadded` DATETIME NULL,
  `version` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `notificationlist` (
  `notificationlistid` VARCHAR(64) NULL,
  `notificationid` VARCHAR(64) NULL
);

CREATE TABLE IF NOT EXISTS `processperf` (
  `timecollected` BIGINT NULL,
  `device` BIGINT NULL,
  `id` BIGINT NULL,
  `cpuusage` DOUBLE NULL,
  `processid` BIGINT NULL,
  `memusage` DOUBLE NULL,
  `memusagepercent` DOUBLE NULL,
  `pagefileusage` DOUBLE NULL,
  `pagefileusagepercent` DOUBLE NULL,
  `virtualmemusage` DOUBLE NULL,
  `virtualmemusagepercent` DOUBLE NULL,
  `responsetime` BIGINT NULL,
  `loss` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `reportcollections` (
  `reporttoken` VARCHAR(64) NULL,
  `reportcollectionname` VARCHAR(255) NULL,
  `reportcollectiondescription` VARCHAR(255) NULL,
  `checkedin` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `reportfiles` (
  `reportid` VARCHAR(64) NULL,
  `reporttype` BIGINT NULL,
  `timecollected` BIGINT NULL,
  `reportdescription` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `resolutiontypes` (
  `resolution` BIGINT NULL,
  `resolutionname` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `serverstatistics` (
  `datetime` BIGINT NULL,
  `serverid` VARCHAR(255) NULL,
  `stattype` BIGINT NULL,
  `statdata` TEXT NULL
);

CREATE TABLE IF NOT EXISTS `severitytypes` (
  `severity` BIGINT NULL,
  `severityname` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `snmpdata` (
  `timecollected` BIGINT NULL,
  `loss` BIGINT NULL,
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `avgval` DOUBLE NULL,
  `minval` DOUBLE NULL,
  `maxval` DOUBLE NULL,
  `valuestr` TEXT NULL,
  `response` BIGINT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `snmpinterfaces` (
  `device` BIGINT NULL,
  `ifname` VARCHAR(255) NULL,
  `nodeid` BIGINT NULL,
  `ifdescr` VARCHAR(255) NULL,
  `ifalias` VARCHAR(255) NULL,
  `iftype` BIGINT NULL,
  `ifmtu` BIGINT NULL,
  `interfacetype` BIGINT NULL,
  `ifspeed` BIGINT NULL,
  `ifphysaddress` VARCHAR(255) NULL,
  `ifadminstatus` BIGINT NULL,
  `ifoperstatus` BIGINT NULL,
  `iflastchange` BIGINT NULL,
  `statusseverity` BIGINT NULL,
  `statustext` TEXT NULL,
  `collectstats` BIGINT NULL,
  `ifinbps` DOUBLE NULL,
  `ifoutbps` DOUBLE NULL
);

CREATE TABLE IF NOT EXISTS `snmpinterfacetraffic` (
  `timecollected` BIGINT NULL,
  `interfaceid` BIGINT NULL,
  `device` BIGINT NULL,
  `ifinbps` DOUBLE NULL,
  `ifoutbps` DOUBLE NULL
);

CREATE TABLE IF NOT EXISTS `snmpinterfacevlan` (
  `deviceid` VARCHAR(64) NULL,
  `ifindex` BIGINT NULL,
  `vlan` BIGINT NULL,
  `vlantype` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `snmpmonitors` (
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `wql` TEXT NULL,
  `statustext` TEXT NULL,
  `device` BIGINT NULL,
  `oid` VARCHAR(255) NULL,
  `statusseverity` BIGINT NULL,
  `description` TEXT NULL,
  `active` BIGINT NULL,
  `interval` BIGINT NULL,
  `legend` VARCHAR(255) NULL,
  `datatype` BIGINT NULL,
  `enablethreshold` BIGINT NULL,
  `lastvalue` DOUBLE NULL,
  `thresholdvalue` DOUBLE NULL,
  `thresholdchecktype` BIGINT NULL,
  `thresholdalarmcount` BIGINT NULL,
  `enableclearthreshold` BIGINT NULL,
  `clearthresholdvalue` DOUBLE NULL,
  `alertseveritylevel` BIGINT NULL,
  `lasttextvalue` TEXT NULL,
  `monitortype` BIGINT NULL,
  `thresholdstrvalue` TEXT NULL,
  `monitoragent` BIGINT NULL,
  `clearthresholdstrvalue` TEXT NULL,
  `enablenotification` BIGINT NULL,
  `notificationlistid` VARCHAR(64) NULL,
  `valuescale` DOUBLE NULL,
  `valuescaletype` BIGINT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `srcdsteventcol` (
  `srcdstid` VARCHAR(64) NULL,
  `eventid` VARCHAR(64) NULL
);

CREATE TABLE IF NOT EXISTS `srcdstforensics` (
  `eventid` VARCHAR(64) NULL,
  `timecollected` BIGINT NULL,
  `eventtag` VARCHAR(255) NULL,
  `device` BIGINT NULL,
  `devicetype` VARCHAR(255) NULL,
  `srcip` BIGINT NULL,
  `srcport` BIGINT NULL,
  `dstip` BIGINT NULL,
  `dstport` BIGINT NULL,
  `protocol` BIGINT NULL,
  `ack` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `srcdststats` (
  `timecollected` BIGINT NULL,
  `timestarted` BIGINT NULL,
  `device` BIGINT NULL,
  `eventtag` VARCHAR(255) NULL,
  `devicetype` VARCHAR(255) NULL,
  `srcip` BIGINT NULL,
  `srcport` BIGINT NULL,
  `dstip` BIGINT NULL,
  `dstport` BIGINT NULL,
  `sendbytes` BIGINT NULL,
  `recvbytes` BIGINT NULL,
  `totalbytes` BIGINT NULL,
  `totaltime` BIGINT NULL,
  `reason` TEXT NULL,
  `protocol` BIGINT NULL,
  `user` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `storageperf` (
  `timecollected` BIGINT NULL,
  `device` BIGINT NULL,
  `id` BIGINT NULL,
  `totalstorage` DOUBLE NULL,
  `usedstorage` DOUBLE NULL,
  `freestorage` DOUBLE NULL,
  `loss` BIGINT NULL,
  `percentfree` DOUBLE NULL,
  `percentused` DOUBLE NULL
);

CREATE TABLE IF NOT EXISTS `tags` (
  `tagid` VARCHAR(64) NULL,
  `tagname` VARCHAR(255) NULL,
  `tagdescription` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `tags_deviceid` (
  `tagid` VARCHAR(64) NULL,
  `deviceid` VARCHAR(64) NULL
);

CREATE TABLE IF NOT EXISTS `tags_monitors` (
  `tagid` VARCHAR(64) NULL,
  `monitorid` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `tags_networkinterfaces` (
  `deviceid` VARCHAR(64) NULL,
  `tagid` VARCHAR(64) NULL,
  `nodeid` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `updatepaths` (
  `path` TEXT NULL,
  `id` BIGINT NOT NULL AUTO_INCREMENT,
  `pathtype` BIGINT NULL,
  `description` TEXT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE IF NOT EXISTS `userroles` (
  `role` BIGINT NULL,
  `roledescription` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `users` (
  `username` VARCHAR(255) NULL,
  `password` VARCHAR(255) NULL,
  `userid` VARCHAR(64) NULL,
  `firstname` VARCHAR(255) NULL,
  `changepassword` BIGINT NULL,
  `lastname` VARCHAR(255) NULL,
  `role` BIGINT NULL,
  `email` VARCHAR(255) NULL,
  `mobilenr` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `virtualmemperf` (
  `timecollected` BIGINT NULL,
  `device` BIGINT NULL,
  `virtualmemused` BIGINT NULL,
  `virtualmemfree` BIGINT NULL,
  `virtualmemlargest` DOUBLE NULL
);

CREATE TABLE IF NOT EXISTS `vminfrastructureconfiguration` (
  `vminfrastructureid` VARCHAR(64) NULL,
  `hostname` VARCHAR(255) NULL,
  `credentialid` VARCHAR(64) NULL,
  `vminfrastructuretype` BIGINT NULL,
  `description` TEXT NULL
);

CREATE TABLE IF NOT EXISTS `vminfrastructuredatastore` (
  `vminfrastructureid` VARCHAR(64) NULL,
  `vmmoref` VARCHAR(255) NULL,
  `name` VARCHAR(255) NULL,
  `totalstorage` DOUBLE NULL,
  `freestorage` DOUBLE NULL,
  `usedstorage` DOUBLE NULL,
  `datastoretype` BIGINT NULL,
  `version` BIGINT NULL,
  `datastoreurl` VARCHAR(255) NULL,
  `accessable` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `vminfrastructuredevice` (
  `deviceid` VARCHAR(64) NULL,
  `vminfrastructureid` VARCHAR(64) NULL,
  `vminstanceuuid` VARCHAR(64) NULL,
  `markedfordelete` BIGINT NULL,
  `credentialid` VARCHAR(64) NULL,
  `powerstate` VARCHAR(255) NULL,
  `gueststate` VARCHAR(255) NULL,
  `guesttoolsstate` BIGINT NULL,
  `hostname` VARCHAR(255) NULL,
  `guesttoolsversion` VARCHAR(255) NULL,
  `snapshotstate` BIGINT NULL,
  `guesthwversion` BIGINT NULL,
  `ipaddresses` TEXT NULL,
  `runningos` VARCHAR(255) NULL,
  `numcpu` BIGINT NULL,
  `configuredos` VARCHAR(255) NULL,
  `vmpath` TEXT NULL,
  `memorymb` BIGINT NULL,
  `name` VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS `vminfrastructuredeviceguestnic` (
  `vminfrastructureid` VARCHAR(64) NULL,
  `vminstanceuuid` VARCHAR(64) NULL,
  `name` VARCHAR(255) NULL,
  `id` BIGINT NULL,
  `connected` BIGINT NULL,
  `ipaddress` VARCHAR(255) NULL,
  `ipv6address` VARCHAR(255) NULL,
  `macaddress` VARCHAR(255) NULL,
  `networkname` VARCHAR(255) NULL,
  `nictype` BIGINT NULL,
  `switchport` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `vminfrastructurehost` (
  `deviceid` VARCHAR(64) NULL,
  `vminfrastructureid` VARCHAR(64) NULL,
  `vminstanceuuid` VARCHAR(64) NULL,
  `hostname` VARCHAR(255) NULL,
  `powerstate` VARCHAR(255) NULL,
  `hoststate` BIGINT NULL,
  `hostversion` VARCHAR(255) NULL,
  `ipaddress` VARCHAR(255) NULL,
  `productname` VARCHAR(255) NULL,
  `productversion` VARCHAR(255) NULL,
  `productbuild` VARCHAR(255) NULL,
  `cpucount` BIGINT NULL,
  `cpucores` BIGINT NULL,
  `cpumhz` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `vminfrastructurenetwork` (
  `vminfrastructureid` VARCHAR(64) NULL,
  `vmmoref` VARCHAR(255) NULL,
  `networkname` VARCHAR(255) NULL,
  `switchtype` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `vminfrastructuresnapshot` (
  `vminfrastructureid` VARCHAR(64) NULL,
  `vmmoref` VARCHAR(255) NULL,
  `vmuuid` VARCHAR(255) NULL,
  `snapshotname` VARCHAR(255) NULL,
  `description` TEXT NULL,
  `createtime` DATETIME NULL,
  `vmparentsnapshotmoref` VARCHAR(255) NULL,
  `vmname` VARCHAR(255) NULL,
  `state` BIGINT NULL,
  `id` BIGINT NULL,
  `size` BIGINT NULL
);

CREATE TABLE IF NOT EXISTS `archive_srcdststats` LIKE `srcdststats`;

INSERT INTO `severitytypes` (`severity`, `severityname`)
SELECT * FROM (SELECT 0, 'Emergency' UNION ALL SELECT 1, 'Alert' UNION ALL SELECT 2, 'Critical' UNION ALL SELECT 3, 'Error'
  UNION ALL SELECT 4, 'Warning' UNION ALL SELECT 5, 'Notice' UNION ALL SELECT 6, 'Informational' UNION ALL SELECT 7, 'Debug') AS s
WHERE NOT EXISTS (SELECT 1 FROM `severitytypes`);

INSERT INTO `resolutiontypes` (`resolution`, `resolutionname`)
SELECT * FROM (SELECT 0, 'Open' UNION ALL SELECT 255, 'Resolved') AS r
WHERE NOT EXISTS (SELECT 1 FROM `resolutiontypes`);
