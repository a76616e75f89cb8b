/*
 * Reads device health, storage, process, DHCP, LLDP, VLAN, routing and ARP data over SNMP, and
 * writes Cisco configuration-copy and IP SLA rows. Single numeric readings go through SNMPGetLong,
 * which turns a failed or non-numeric reply into zero. Several scalars of one row go through
 * SNMPGetValues, which sets Status and StatusText on a caller-supplied SNMP_Data and returns the
 * values as text in request order. Table data comes from WalkSubTree2, and rows are rebuilt by
 * splitting each returned OID into a column number and a row index. Many methods catch their own
 * exceptions, raise ReturnErrorEvent, and return zero, null, an empty list or a partly filled
 * result, depending on the method.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Org.Snmp.Snmp_pp;
using PelbeVel;

namespace NSSnmpInfo
{
    public partial class SNMP_Info
    {
        #region CPU and memory

        /// <summary>
        /// A numeric value, or zero when the reply is not numeric or the read fails.
        /// </summary>
        private long SNMPGetLong(string Name, string IPAddress, string readcommunity, int version, string OID)
        {
            // Stays 0 when the reply is not numeric or the request throws, so callers cannot tell
            // a failure from a real zero reading.
            long returnValue = default;
            try
            {
                // The timeout is fixed at 5000 here, whatever the caller uses elsewhere.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, OID, 5000);
                // A non-numeric reply is skipped rather than converted, so Conversions.ToLong
                // never sees text it would reject.
                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                // The null-conditional call means that, with no subscriber, the error is dropped
                // and only the zero result remains.
                ReturnErrorEvent?.Invoke("Error in " + Name + " - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        /// <summary>
        /// CPU busy percentage over five minutes (cpmCPUTotal5min).
        /// </summary>
        public long getSNMPCiscoCPU5Min(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            // SNMP version 1 is fixed here, and the reading comes from row 1 of the CPU table.
            return SNMPGetLong("getSNMPCiscoCPU5Min", IPAddress, readcommunity, 1, "1.3.6.1.4.1.9.9.109.1.1.1.1.5.1");
        }

        /// <summary>
        /// Free bytes of the first memory pool.
        /// </summary>
        public long getSNMPCiscoMemFree(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            // Version 1 is fixed, and row 1 of the memory pool table is read.
            return SNMPGetLong("getSNMPCiscoMemFree", IPAddress, readcommunity, 1, "1.3.6.1.4.1.9.9.48.1.1.1.6.1");
        }

        /// <summary>
        /// CPU busy percentage over five minutes of the old Cisco MIB (avgBusy5).
        /// </summary>
        public long getSNMPCiscoOldCPU5Min(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            // Version 1 is fixed; the value is a single scalar instance (.0), not a table row.
            return SNMPGetLong("getSNMPCiscoOldCPU5Min", IPAddress, readcommunity, 1, "1.3.6.1.4.1.9.2.1.58.0");
        }

        /// <summary>
        /// Total memory in bytes of the old Cisco MIB; the free figure is getSNMPCiscoOldMemFree.
        /// </summary>
        public long getSNMPCiscoOldMemTotal(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            // Version 1 is fixed. Used memory is not returned; callers combine this total with
            // getSNMPCiscoOldMemFree themselves.
            return SNMPGetLong("getSNMPCiscoOldMemTotal", IPAddress, readcommunity, 1, "1.3.6.1.4.1.9.3.6.6.0");
        }

        /// <summary>
        /// Reads one controller CPU scalar through SNMPGetLong with the caller's SNMP version; zero
        /// on failure or on a non-numeric reply.
        /// </summary>
        public long getSNMPCiscoWLC_CPU(string IPAddress, string readcommunity, int version)
        {
            return SNMPGetLong("getSNMPCiscoWLC_CPU", IPAddress, readcommunity, version, "1.3.6.1.4.1.14179.1.1.5.1.0");
        }

        /// <summary>
        /// The average five-minute CPU load over all CPUs (cpmCPUTotal5minRev).
        /// </summary>
        public long getSNMPCiscoFTD_CPU(string IPAddress, string readcommunity, int version)
        {
            try
            {
                // Each row of this column is one CPU, so the walk yields as many loads as the
                // device reports processors.
                List<SNMP_Walk_Data> Loads = WalkSubTree2(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.109.1.1.1.1.8", 5000, 161);
                // A non-numeric load makes Conversions.ToLong throw; the catch below then turns
                // the whole reading into 0.
                long Sum = 0;
                foreach (SNMP_Walk_Data Load in Loads)
                    Sum += Conversions.ToLong(Load.Value);
                // An empty walk returns 0 instead of dividing by zero. Math.Round rounds half to
                // even: loads 10, 15 and 20 give 45 / 3 = 15, while loads 10 and 15 give 12.5,
                // which becomes 12.
                return Loads.Count == 0 ? 0L : checked((long)Math.Round((double)Sum / Loads.Count));
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPCiscoFTD_CPU - Generel " + IPAddress, ex.Message);
                return 0L;
            }
        }

        /// <summary>
        /// Reads the same total-memory scalar that getSNMPSynologyMemoryUsed treats as the total,
        /// using the caller's version.
        /// </summary>
        public long getSNMPCiscoFTD_TotalMem(string IPAddress, string readcommunity, int version)
        {
            return SNMPGetLong("getSNMPCiscoFTD_TotalMem", IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.5.0");
        }

        /// <summary>
        /// Reads the same scalar that getSNMPSynologyMemoryUsed treats as available memory; used
        /// memory is left to the caller to derive.
        /// </summary>
        public long getSNMPCiscoFTD_FreeMem(string IPAddress, string readcommunity, int version)
        {
            return SNMPGetLong("getSNMPCiscoFTD_FreeMem", IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.6.0");
        }

        /// <summary>
        /// fgSysCpuUsage in percent.
        /// </summary>
        public long getSNMPFortinetCPU(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            // Version 1 is fixed for this request.
            return SNMPGetLong("getSNMPFortinetCPU", IPAddress, readcommunity, 1, "1.3.6.1.4.1.12356.101.4.1.3.0");
        }

        /// <summary>
        /// cpuBusyTimePerCent.
        /// </summary>
        public long getSNMPNetappCPU(string IPAddress, string readcommunity, int version)
        {
            // Uses the caller's SNMP version, unlike the Cisco and Fortinet readers above.
            return SNMPGetLong("getSNMPNetappCPU", IPAddress, readcommunity, version, "1.3.6.1.4.1.789.1.2.1.3.0");
        }

        /// <summary>
        /// The five-minute load average (laLoadInt) of the UCD load table.
        /// </summary>
        public long getSNMPSynology_CPU_Load5(string IPAddress, string readcommunity, int version)
        {
            // The row index 2 at the end of the OID selects the five-minute entry of the load
            // table.
            return SNMPGetLong("getSNMPSynology_CPU_Load5", IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.10.1.5.2");
        }

        /// <summary>
        /// Total, used and available (free) real memory as text in an ArrayList, in that order.
        /// </summary>
        public SNMP_Data getSNMPSynologyMemoryUsed(string IPAddress, string readcommunity, int version)
        {
            // OID carries a label rather than an object identifier, because the value combines two
            // readings.
            SNMP_Data Result = new SNMP_Data();
            Result.OID = "Synology Memory Used";
            // Any version other than 2 returns before a request is sent, with only OID and
            // StatusText set on the result.
            if (version != 2)
            {
                Result.StatusText = "Synology Memory Used : SNMP Version 2 or 3 Should be used instead of SNMP Version 1";
                return Result;
            }
            // Both scalars are fetched in one request; SNMPGetValues writes Status and StatusText
            // onto Result.
            ArrayList Values = SNMPGetValues(IPAddress, readcommunity, version, new[] { "1.3.6.1.4.1.2021.4.5.0", "1.3.6.1.4.1.2021.4.6.0" }, Result);
            if (Values != null)
            {
                long RealTotal = Conversions.ToLong(Values[0]);
                long RealAvailable = Conversions.ToLong(Values[1]);
                // Used is total minus available, and all three are stored as strings. For example,
                // a total of 4000000 and available of 1500000 give "4000000", "2500000",
                // "1500000". A non-numeric reply makes Conversions.ToLong throw, and this method
                // does not catch that.
                Result.Value = new ArrayList { RealTotal.ToString(), (RealTotal - RealAvailable).ToString(), RealAvailable.ToString() };
            }
            return Result;
        }

        /// <summary>
        /// The hrStorageTable row of the physical memory (hrStorageRam): allocation units, size
        /// and used as numbers, or null.
        /// </summary>
        private long[] getHostRessourcesRam(string IPAddress, string readcommunity, int version)
        {
            // Each value of the storage-type column is a type OID. The row index of a matching row
            // selects the other columns.
            foreach (SNMP_Walk_Data StorageType in WalkSubTree2(IPAddress, readcommunity, version, "1.3.6.1.2.1.25.2.3.1.2", 5000, 161))
            {
                // The comparison is textual, so the value must render exactly as this dotted form
                // (hrStorageRam) for the row to match.
                if (Conversions.ToString(StorageType.Value) != "1.3.6.1.2.1.25.2.1.2")
                    continue;
                // The row index is everything after the last dot of the returned OID, for example
                // "1" from "...25.2.3.1.2.1".
                string Index = StorageType.OID.Substring(StorageType.OID.LastIndexOf('.') + 1);
                // Columns 4, 5 and 6 of the same row are allocation units, size and used,
                // requested together so they come from one reply.
                ArrayList Values = SNMPGetValues(IPAddress, readcommunity, version, new[] { "1.3.6.1.2.1.25.2.3.1.4." + Index, "1.3.6.1.2.1.25.2.3.1.5." + Index, "1.3.6.1.2.1.25.2.3.1.6." + Index }, new SNMP_Data());
                if (Values == null)
                    return null;
                // Only the first RAM row is used; the method returns inside the loop once it is
                // found.
                return new[] { Conversions.ToLong(Values[0]), Conversions.ToLong(Values[1]), Conversions.ToLong(Values[2]) };
            }
            // Reached when no row has the RAM type, including when the walk returns no rows.
            return null;
        }

        /// <summary>
        /// Used physical memory in bytes from the HOST-RESOURCES storage table.
        /// </summary>
        public long getSNMPWindowsMemUsed(string IPAddress, string readcommunity, string writecommunity, int version)
        {
            try
            {
                long[] Ram = getHostRessourcesRam(IPAddress, readcommunity, version);
                // Bytes used = allocation unit size × used units. For example, 4096 × 524288 =
                // 2147483648. The checked multiply throws on overflow, which the catch turns into
                // 0.
                return Ram == null ? 0L : checked(Ram[0] * Ram[2]);
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPWindowsMemUsed - Generel " + IPAddress, ex.Message);
                return 0L;
            }
        }

        /// <summary>
        /// Total physical memory in bytes from the HOST-RESOURCES storage table.
        /// </summary>
        public long getSNMPWindowsMemTotal(string IPAddress, string readcommunity, string writecommunity, int version)
        {
            try
            {
                long[] Ram = getHostRessourcesRam(IPAddress, readcommunity, version);
                // Bytes total = allocation unit size × size in units. For example, 4096 × 1048576
                // = 4294967296. As with used memory, an overflow ends in the catch and returns 0.
                return Ram == null ? 0L : checked(Ram[0] * Ram[1]);
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPWindowsMemTotal - Generel " + IPAddress, ex.Message);
                return 0L;
            }
        }

        #endregion

        #region Storage, processes and DHCP

        /// <summary>
        /// Gets the OIDs in one request and returns their values as text in the same order, with
        /// Status and StatusText set on Result; null (Status false) when any is missing.
        /// </summary>
        private ArrayList SNMPGetValues(string IPAddress, string readcommunity, int version, string[] OIDs, SNMP_Data Result)
        {
            try
            {
                // Every OID is sent with the SNMPInteger type and no value. The list order fixes
                // the order of the values returned.
                ArrayList ToGet = new ArrayList();
                foreach (string OID in OIDs)
                    ToGet.Add(new SNMP_Data_Value(OID, SNMP_DataType.SNMPInteger, null));
                // This uses a fixed 10000 ms timeout, the shared retry count and port 161,
                // whatever the caller's other settings are.
                List<SNMP_Walk_Data> Response = SNMPGetArrayToWalkData(IPAddress, readcommunity, version, ToGet, 10000, _GlobalRetries, 161);
                // A reply with fewer or more items than requested counts as no data. Callers index
                // the result by position, so it must line up with OIDs.
                if (Response == null || Response.Count != OIDs.Length)
                {
                    Result.Status = false;
                    Result.StatusText = "No data";
                    return null;
                }
                ArrayList Values = new ArrayList();
                foreach (SNMP_Walk_Data Item in Response)
                    Values.Add(Conversions.ToString(Item.Value));
                Result.Status = true;
                Result.StatusText = "OK";
                return Values;
            }
            catch (Exception ex)
            {
                // Any exception, including one from the request itself, gives null with the
                // message in StatusText.
                Result.Status = false;
                Result.StatusText = "Error in " + IPAddress + " " + ex.Message;
                return null;
            }
        }

        private SNMP_Data getStorageValues(string IPAddress, string readcommunity, int version, string StorageIndex, params string[] Columns)
        {
            SNMP_Data Result = new SNMP_Data();
            Result.OID = StorageIndex;
            // Each column OID gets the row index appended. For example, index "3" turns
            // "1.3.6.1.2.1.25.2.3.1.4" into "1.3.6.1.2.1.25.2.3.1.4.3".
            string[] OIDs = Array.ConvertAll(Columns, c => c + "." + StorageIndex);
            // Value is null when any column is missing or the request fails; Status and StatusText
            // explain which.
            Result.Value = SNMPGetValues(IPAddress, readcommunity, version, OIDs, Result);
            return Result;
        }

        /// <summary>
        /// Allocation units, size and used units of one hrStorageTable row.
        /// </summary>
        public SNMP_Data getHostRessourcesStorageUsed(string IPAddress, string readcommunity, int version, string StorageIndex)
        {
            return getStorageValues(IPAddress, readcommunity, version, StorageIndex, "1.3.6.1.2.1.25.2.3.1.4", "1.3.6.1.2.1.25.2.3.1.5", "1.3.6.1.2.1.25.2.3.1.6");
        }

        /// <summary>
        /// Total, used and available kilobytes of one UCD dskTable row.
        /// </summary>
        public SNMP_Data getHostRessourcesStorageUsedUbuntu(string IPAddress, string readcommunity, int version, string StorageIndex)
        {
            // Columns are listed 6, 8, 7 rather than in table order, so positions read total,
            // used, available.
            return getStorageValues(IPAddress, readcommunity, version, StorageIndex, "1.3.6.1.4.1.2021.9.1.6", "1.3.6.1.4.1.2021.9.1.8", "1.3.6.1.4.1.2021.9.1.7");
        }

        /// <summary>
        /// Total, used and available kilobytes of one NetApp dfTable row.
        /// </summary>
        public SNMP_Data getNetappHostRessourcesStorageUsed(string IPAddress, string readcommunity, int version, string StorageIndex)
        {
            // Columns 3, 4 and 5 come back as total, used and available, in that order.
            return getStorageValues(IPAddress, readcommunity, version, StorageIndex, "1.3.6.1.4.1.789.1.5.4.1.3", "1.3.6.1.4.1.789.1.5.4.1.4", "1.3.6.1.4.1.789.1.5.4.1.5");
        }

        /// <summary>
        /// Allocated, unallocated and used space of one Equallogic volume.
        /// </summary>
        public SNMP_Data getEqullogicHostRessourcesStorageUsed(string IPAddress, string readcommunity, int version, string StorageIndex)
        {
            SNMP_Data Result = new SNMP_Data();
            Result.OID = StorageIndex;
            // Like the Synology reader, anything but version 2 returns without a request.
            if (version != 2)
            {
                Result.StatusText = "Equallogic Storage : SNMP Version 2 or 3 Should be used instead of SNMP Version 1";
                return Result;
            }
            // The two values come from two different tables that share the same volume index.
            ArrayList Values = SNMPGetValues(IPAddress, readcommunity, version, new[] { "1.3.6.1.4.1.12740.5.1.7.1.1.8." + StorageIndex, "1.3.6.1.4.1.12740.5.1.7.7.1.13." + StorageIndex }, Result);
            if (Values != null)
            {
                long Allocation = Conversions.ToLong(Values[0]);
                long AllocatUnits = Conversions.ToLong(Values[1]);
                // The third entry is the first minus the second. For example, 1000 and 400 give
                // "1000", "400", "600", stored as strings.
                Result.Value = new ArrayList { Allocation.ToString(), AllocatUnits.ToString(), (Allocation - AllocatUnits).ToString() };
            }
            return Result;
        }

        /// <summary>
        /// Text such as "1.5 TB" in bytes.
        /// </summary>
        private static long QNAPStorageValue(string StorageVal)
        {
            // Splits on a single space: "1.5 TB" gives ["1.5", "TB"], and a bare number gives one
            // part.
            string[] Parts = Strings.Split(StorageVal.Trim(), " ");
            // Invariant culture makes "1.5" parse with a dot on any machine locale. Text that is
            // not a number throws a FormatException here.
            decimal Number = decimal.Parse(Parts[0], System.Globalization.CultureInfo.InvariantCulture);
            // A missing unit falls to the default and is taken as bytes. Units are case-sensitive,
            // so "tb" also falls to the default. Multiples are binary: "1.5 TB" = 1.5 × 1024⁴ =
            // 1649267441664.
            switch (Parts.Length > 1 ? Parts[1] : "")
            {
                // The long cast truncates any fraction. Decimal keeps the multiplication exact
                // until that point.
                case "TB": return (long)(Number * 1024m * 1024m * 1024m * 1024m);
                case "GB": return (long)(Number * 1024m * 1024m * 1024m);
                case "MB": return (long)(Number * 1024m * 1024m);
                // For example, "0.5 KB" gives 512.
                case "KB": return (long)(Number * 1024m);
                default: return (long)Number;
            }
        }

        /// <summary>
        /// Total, free and used bytes of one QNAP volume.
        /// </summary>
        public SNMP_Data getQNAPHostRessourcesStorageUsed(string IPAddress, string readcommunity, int version, string StorageIndex)
        {
            SNMP_Data Result = new SNMP_Data();
            Result.OID = StorageIndex;
            if (version != 2)
            {
                Result.StatusText = "QNAP Storage : SNMP Version 2 or 3 Should be used instead of SNMP Version 1";
                return Result;
            }
            // Column 4 is taken as the total and column 5 as used, for the same volume index.
            ArrayList Values = SNMPGetValues(IPAddress, readcommunity, version, new[] { "1.3.6.1.4.1.24681.1.2.17.1.4." + StorageIndex, "1.3.6.1.4.1.24681.1.2.17.1.5." + StorageIndex }, Result);
            if (Values != null)
            {
                // QNAPStorageValue can throw on unparsable text; this method has no catch, so the
                // exception reaches the caller.
                long Total = QNAPStorageValue(Conversions.ToString(Values[0]));
                long Used = QNAPStorageValue(Conversions.ToString(Values[1]));
                // Unlike the other storage readers, the values here are stored as longs, not
                // strings, in the order total, free (total − used), used.
                Result.Value = new ArrayList { Total, Total - Used, Used };
            }
            return Result;
        }

        /// <summary>
        /// The running programs (hrSWRunName) with their process IDs.
        /// </summary>
        public List<ProcessInfo> getHostRessourcesProcesses(string IPAddress, string readcommunity, int version)
        {
            try
            {
                List<ProcessInfo> Processes = new List<ProcessInfo>();
                // The index of each hrSWRunName row is the process ID, so one walk gives both name
                // and ID.
                foreach (SNMP_Walk_Data Item in WalkSubTree2(IPAddress, readcommunity, version, "1.3.6.1.2.1.25.4.2.1.2", 5000, 161))
                {
                    ProcessInfo Process = new ProcessInfo();
                    // For example, "...25.4.2.1.2.4312" gives process ID 4312.
                    Process.ProcessID = Conversions.ToInteger(Item.OID.Substring(Item.OID.LastIndexOf('.') + 1));
                    Process.ProcessName = Conversions.ToString(Item.Value);
                    Processes.Add(Process);
                }
                return Processes;
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("getHostRessourcesProcesses " + IPAddress, ex.Message);
                // On error the result is null, not an empty list; getProcessInfo copes with this
                // through its null-conditional call.
                return null;
            }
        }

        /// <summary>
        /// The first running program with the given name, or null.
        /// </summary>
        public ProcessInfo getProcessInfo(string IPAddress, string readcommunity, int version, string ProcessName)
        {
            List<ProcessInfo> Processes = getHostRessourcesProcesses(IPAddress, readcommunity, version);
            // The match is exact and case-sensitive, and the first process in walk order wins. The
            // result is null when no process matches or the walk failed.
            return Processes?.Find(p => p.ProcessName == ProcessName);
        }

        /// <summary>
        /// Addresses in use and free of one Windows DHCP scope, in that order.
        /// </summary>
        public SNMP_Data getWindowsDHCPUsage(string IPAddress, string readcommunity, int version, string Scope)
        {
            SNMP_Data Result = new SNMP_Data();
            Result.OID = Scope;
            // Columns 2 and 3 are read with the scope appended as the row index, in one request.
            ArrayList Values = SNMPGetValues(IPAddress, readcommunity, version, new[] { "1.3.6.1.4.1.311.1.3.2.1.1.2." + Scope, "1.3.6.1.4.1.311.1.3.2.1.1.3." + Scope }, Result);
            // Conversions.ToLong throws on non-numeric text, and this method does not catch it.
            if (Values != null)
                Result.Value = new ArrayList { Conversions.ToLong(Values[0]), Conversions.ToLong(Values[1]) };
            return Result;
        }

        /// <summary>
        /// One DHCP monitor per scope of the Windows DHCP server's scope table.
        /// </summary>
        public ArrayList DiscoverHostResoucesSNMPWindowsDHCP(string IPAddress, string readcommunity, int version)
        {
            ArrayList Monitors = new ArrayList();
            try
            {
                // The value of each scope-table row, not its OID, becomes the monitor's OID and
                // description.
                foreach (SNMP_Walk_Data Scope in WalkSubTree2(IPAddress, readcommunity, version, "1.3.6.1.4.1.311.1.3.2.1.1.1", 5000, 161))
                {
                    Monitors.Add(new SNMPMonitorConfiguration
                    {
                        MonAgentType = MonitorAgentType.SNMP,
                        MonType = MonitorType.DHCP_Agent_Windows,
                        OID = Conversions.ToString(Scope.Value),
                        Description = "DHCP Scope " + Conversions.ToString(Scope.Value),
                        Active = true
                    });
                }
            }
            catch (Exception ex)
            {
                // The list built before an error is still returned, unlike the storage discovery
                // methods, which return null.
                ReturnErrorEvent?.Invoke("DiscoverHostResoucesSNMPWindowsDHCP " + IPAddress, ex.Message);
            }
            return Monitors;
        }

        /// <summary>
        /// One storage monitor per row of a table column: the row index (what follows the column
        /// OID) is the monitor's OID and the column's value its description.
        /// </summary>
        private ArrayList DiscoverStorageColumn(string IPAddress, string readcommunity, int version, string ColumnOID, int Timeout, ArrayList Monitors)
        {
            // Every row of the walked column becomes one HWStorage monitor.
            foreach (SNMP_Walk_Data Row in WalkSubTree2(IPAddress, readcommunity, version, ColumnOID, Timeout, 161))
            {
                Monitors.Add(new SNMPMonitorConfiguration
                {
                    MonAgentType = MonitorAgentType.SNMP,
                    MonType = MonitorType.HWStorage,
                    OID = Row.OID.TrimStart('.').Substring(ColumnOID.Length + 1),
                    Description = Conversions.ToString(Row.Value),
                    Active = true
                });
            }
            // Returns the list it was given, so storage monitors are appended after anything the
            // caller already added.
            return Monitors;
        }

        /// <summary>
        /// One CPU monitor per processor (hrProcessorLoad, "CPU 0", "CPU 1" in walk order) and one
        /// storage monitor per hrStorageTable row; null when the device can not be read.
        /// </summary>
        public ArrayList DiscoverHostResouces(string IPAddress, string readcommunity, int version)
        {
            try
            {
                ArrayList Monitors = new ArrayList();
                int CPU_Index = 0;
                // CPU monitors keep the full OID from the walk, while storage monitors keep only
                // the row index.
                foreach (SNMP_Walk_Data CPU in getHostRessources_CPU_OIDS(IPAddress, readcommunity, version))
                {
                    Monitors.Add(new SNMPMonitorConfiguration
                    {
                        MonAgentType = MonitorAgentType.SNMP,
                        MonType = MonitorType.CPU,
                        OID = CPU.OID,
                        Description = "CPU " + CPU_Index.ToString(),
                        Active = true
                    });
                    CPU_Index++;
                }
                // The storage walk uses a 3000 ms timeout and the hrStorageDescr column for
                // descriptions, and it adds to the same list that holds the CPU monitors.
                return DiscoverStorageColumn(IPAddress, readcommunity, version, "1.3.6.1.2.1.25.2.3.1.3", 3000, Monitors);
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("DiscoverHostResouces " + IPAddress, ex.Message);
                return null;
            }
        }

        /// <summary>
        /// One storage monitor per UCD dskTable row (dskPath); null when the device can not be read.
        /// </summary>
        public ArrayList DiscoverHostResoucesUbuntuDisk(string IPAddress, string readcommunity, int version)
        {
            try
            {
                // Column 2 of dskTable gives the path, which becomes the description; the row
                // index is the monitor's OID.
                return DiscoverStorageColumn(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.9.1.2", 5000, new ArrayList());
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("DiscoverHostResoucesUbuntuDisk " + IPAddress, ex.Message);
                return null;
            }
        }

        /// <summary>
        /// One storage monitor per NetApp dfTable row (dfFileSys); null when the device can not be read.
        /// </summary>
        public ArrayList DiscoverHostResoucesNetApp(string IPAddress, string readcommunity, int version)
        {
            try
            {
                // NetApp uses a longer timeout of 10000 ms.
                return DiscoverStorageColumn(IPAddress, readcommunity, version, "1.3.6.1.4.1.789.1.5.4.1.2", 10000, new ArrayList());
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("DiscoverHostResoucesNetApp " + IPAddress, ex.Message);
                return null;
            }
        }

        /// <summary>
        /// One storage monitor per QNAP volume (its name); null when the device can not be read.
        /// </summary>
        public ArrayList DiscoverHostResoucesQNAP(string IPAddress, string readcommunity, int version)
        {
            try
            {
                // Column 2 is the volume name; the row index after it is the StorageIndex that
                // getQNAPHostRessourcesStorageUsed expects.
                return DiscoverStorageColumn(IPAddress, readcommunity, version, "1.3.6.1.4.1.24681.1.2.17.1.2", 10000, new ArrayList());
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("DiscoverHostResoucesQNAP " + IPAddress, ex.Message);
                return null;
            }
        }

        #endregion

        #region LLDP

        /// <summary>
        /// Walks the remote LLDP table with the global timeout on port 161 and passes the rows to
        /// WalkToLLDP. On error it returns an empty list rather than null.
        /// </summary>
        public List<SNMP_lldpRemTable> getLLDPRemote(string IPAddress, string readcommunity, int version)
        {
            try
            {
                return WalkToLLDP(WalkSubTree2(IPAddress, readcommunity, version, "1.0.8802.1.1.2.1.4.1", _GlobalTimeout, 161));
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("getLLDPRemote " + IPAddress, ex.Message);
                return new List<SNMP_lldpRemTable>();
            }
        }

        /// <summary>
        /// The local LLDP ports (lldpLocPortTable).
        /// </summary>
        public List<SNMP_lldpLocPortTable> getLLDPLocal(string IPAddress, string readcommunity, int version)
        {
            try
            {
                List<SNMP_lldpLocPortTable> Ports = new List<SNMP_lldpLocPortTable>();
                foreach (SNMP_Walk_Data WD in WalkSubTree2(IPAddress, readcommunity, version, "1.0.8802.1.1.2.1.3.7.1", _GlobalTimeout, 161))
                {
                    // Each OID ends in column.portNum, so the second-to-last part is the column
                    // and the last part is the port.
                    string[] arr = Strings.Split(WD.OID, ".");
                    int Column = Conversions.ToInteger(arr[arr.Length - 2]);
                    int PortNum = Conversions.ToInteger(arr[arr.Length - 1]);
                    // Rows of different columns for the same port merge into one object. Whichever
                    // column reaches a port first creates its entry.
                    SNMP_lldpLocPortTable Port = Ports.Find(p => p.lldpLocPortNum == PortNum);
                    if (Port == null)
                    {
                        Port = new SNMP_lldpLocPortTable { lldpLocPortNum = PortNum };
                        Ports.Add(Port);
                    }
                    // Columns other than 2, 3 and 4 are ignored, though they still create a port
                    // entry.
                    switch (Column)
                    {
                        case 2: Port.lldpLocPortIdSubtype = (LldpPortIdSubtype)Conversions.ToInteger(WD.Value); break;
                        case 3: Port.lldpLocPortId = Conversions.ToString(WD.Value); break;
                        case 4: Port.lldpLocPortDesc = Conversions.ToString(WD.Value); break;
                    }
                }
                return Ports;
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("getLLDPLocal " + IPAddress, ex.Message);
                return null;
            }
        }

        /// <summary>
        /// The management addresses of the LLDP neighbours (lldpRemManAddrTable); the address
        /// is taken from the row index.
        /// </summary>
        public List<SNMP_lldpRemManAddr> getLLDPRemoteManAddr(string IPAddress, DeviceCredential Cred, int Timeout)
        {
            try
            {
                List<SNMP_lldpRemManAddr> Addresses = new List<SNMP_lldpRemManAddr>();
                foreach (SNMP_Walk_Data WD in WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.0.8802.1.1.2.1.4.2.1", Timeout, Cred.Port))
                {
                    // column, then the index: timeMark.localPortNum.remIndex.addrSubtype.addrLength.address...
                    string[] Index = Strings.Split(WD.OID.Substring("1.0.8802.1.1.2.1.4.2.1.".Length), ".");
                    // Fewer than seven parts means no address octets follow the length, so the row
                    // is skipped.
                    if (Index.Length < 7)
                        continue;
                    string Address = string.Join(".", Index, 6, Index.Length - 6);
                    int PortNum = Conversions.ToInteger(Index[2]);
                    int RemIndex = Conversions.ToInteger(Index[3]);
                    // An entry is keyed by address, local port and remote index, so the three
                    // columns of one neighbour address fill the same object.
                    SNMP_lldpRemManAddr Entry = Addresses.Find(a => a.lldpRemManAddr == Address && a.lldpRemLocalPortNum == PortNum && a.lldpRemIndex == RemIndex);
                    if (Entry == null)
                    {
                        Entry = new SNMP_lldpRemManAddr
                        {
                            lldpRemLocalPortNum = PortNum,
                            lldpRemIndex = RemIndex,
                            lldpRemManAddrSubType = Conversions.ToInteger(Index[4]),
                            lldpRemManAddr = Address,
                            IpVersion = Index[5] == "16" ? 6 : 4
                        };
                        Addresses.Add(Entry);
                    }
                    // Index[0] is the column number that precedes the row index.
                    switch (Index[0])
                    {
                        case "3": Entry.lldpRemManAddrIfSubtype = (LldpManAddrIfSubtype)Conversions.ToInteger(WD.Value); break;
                        case "4": Entry.lldpRemManAddrIfId = Conversions.ToInteger(WD.Value); break;
                        case "5": Entry.lldpRemManAddrOID = Conversions.ToString(WD.Value); break;
                    }
                }
                return Addresses;
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("getLLDPRemoteManAddr " + IPAddress, ex.Message);
                return null;
            }
        }

        #endregion

        #region Cisco VLAN, configuration and IP SLA

        /// <summary>
        /// The trunk state of each port (vlanTrunkPortDynamicStatus).
        /// </summary>
        public List<SNMP_InterfaceTrunkState> getCiscoVlanTrunkStatusByIfIndex(string IPAddress, DeviceCredential Cred, int Timeout)
        {
            List<SNMP_InterfaceTrunkState> Trunks = new List<SNMP_InterfaceTrunkState>();
            try
            {
                // The row index is the ifIndex, and the value is the dynamic trunk status.
                foreach (SNMP_Walk_Data WD in WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.9.9.46.1.6.1.1.14", Timeout, Cred.Port))
                {
                    SNMP_InterfaceTrunkState Trunk = new SNMP_InterfaceTrunkState();
                    Trunk.IfIndex = Conversions.ToInteger(WD.OID.Substring(WD.OID.LastIndexOf('.') + 1));
                    switch (Conversions.ToInteger(WD.Value))
                    {
                        case 1: Trunk.TrunkState = Interface_TrunkState.Trunking; break;
                        case 2: Trunk.TrunkState = Interface_TrunkState.NotTrunking; break;
                        // A status of 1 means trunking and 2 means not trunking. Any other number
                        // is recorded as Off.
                        default: Trunk.TrunkState = Interface_TrunkState.Off; break;
                    }
                    Trunks.Add(Trunk);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("getCiscoVlanTrunkStatusByIfIndex " + IPAddress, ex.Message);
            }
            // After an error the entries collected so far are returned, not null.
            return Trunks;
        }

        /// <summary>
        /// The access VLAN of each port (vmVlan).
        /// </summary>
        public List<SNMP_InterfaceAccess> getCiscoVlanAccessByIfIndex(string IPAddress, DeviceCredential Cred, int Timeout)
        {
            List<SNMP_InterfaceAccess> Access = new List<SNMP_InterfaceAccess>();
            try
            {
                // The row index is the ifIndex, and the value is the access VLAN number.
                foreach (SNMP_Walk_Data WD in WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.9.9.68.1.2.2.1.2", Timeout, Cred.Port))
                {
                    Access.Add(new SNMP_InterfaceAccess
                    {
                        IfIndex = Conversions.ToInteger(WD.OID.Substring(WD.OID.LastIndexOf('.') + 1)),
                        VlaNId = Conversions.ToInteger(WD.Value)
                    });
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("getCiscoVlanAccessByIfIndex " + IPAddress, ex.Message);
            }
            return Access;
        }

        /// <summary>
        /// The VLAN bitmaps enabled on a trunk port (1-1023, 1024-2047, 2048-3071, 3072-4095).
        /// </summary>
        public SNMP_TrunkVLANS getSNMP_CiscoTrunkVLANS(string IPAddress, DeviceCredential Cred, int IfInterface, int Timeout)
        {
            SNMP_TrunkVLANS Result = new SNMP_TrunkVLANS();
            try
            {
                // Columns 4, 17, 18 and 19 hold the four VLAN ranges in the order of the summary.
                // They are requested together for the one port.
                string[] Columns = { "4", "17", "18", "19" };
                Vb[] vbs = Array.ConvertAll(Columns, c => new Vb(new Oid("1.3.6.1.4.1.9.9.46.1.6.1.1." + c + "." + IfInterface)));
                // One Get carries all four varbinds. The replies are read by position and assumed
                // to be in request order.
                Vb[] r = SNMPRequest(IPAddress, Cred.CommunityRead, "", Cred.ProtocolVersion, PduType.Get, vbs, Timeout, _GlobalRetries, Cred.Port).Vbs;
                // A varbind that is not an octet string, such as an error value, gives null for
                // that range instead of throwing.
                Func<int, byte[]> Bits = i => r[i].Value is OctetStr ? ((OctetStr)r[i].Value).Data : null;
                Result.VLANS = Bits(0);
                Result.VLANS2K = Bits(1);
                Result.VLANS3K = Bits(2);
                Result.VLANS4K = Bits(3);
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("getSNMP_CiscoTrunkVLANS " + IPAddress, ex.Message);
            }
            // After an exception, the fields not yet assigned stay at their defaults.
            return Result;
        }

        /// <summary>
        /// Copies the running configuration to the startup configuration through a
        /// CISCO-CONFIG-COPY-MIB row made by createAndGo (4) in one set, and reads the copy state
        /// back: true only when it is successful (3).
        /// </summary>
        public bool CiscoSaveRunningConfig(string IPAddress, string readcommunity, string writecommunity, int version)
        {
            // Random.Next excludes its upper bound, so the row index is between 1 and 253.
            string Row = new Random().Next(1, 254).ToString();
            try
            {
                // In one set, column 3 (source) = 4 (running config), column 4 (destination) = 3
                // (startup config), and column 14 (row status) = 4 (createAndGo). The row is
                // therefore created complete. A failed set returns false without waiting.
                if (!SNMPSetValues(IPAddress, writecommunity, version, new[] { new Vb(new Oid("1.3.6.1.4.1.9.9.96.1.1.1.1.3." + Row), new SnmpInt32(4)), new Vb(new Oid("1.3.6.1.4.1.9.9.96.1.1.1.1.4." + Row), new SnmpInt32(3)), new Vb(new Oid("1.3.6.1.4.1.9.9.96.1.1.1.1.14." + Row), new SnmpInt32(4)) }).Status)
                    return false;
                // There is a fixed three-second wait before the single state read. A copy still
                // running after that reports false.
                System.Threading.Thread.Sleep(3000);
                SNMP_Data State = SNMPGetToData(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.96.1.1.1.1.10." + Row, PduType.Get, _GlobalTimeout, _GlobalRetries);
                // The state is compared as text. Any status other than 3, or a failed read, gives
                // false.
                return State.Status && Conversions.ToString(State.Value) == "3";
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("CiscoSaveRunningConfig " + IPAddress, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// The IP SLA operations of the device (rttMonCtrlAdminTable).
        /// </summary>
        public List<SNMP_rttMonCtrlAdminTable> getSNMP_rttMonCtrlAdminIndex2(string IPAddress, string readcommunity, int version)
        {
            try
            {
                List<SNMP_rttMonCtrlAdminTable> Entries = new List<SNMP_rttMonCtrlAdminTable>();
                // Each OID ends in column.index, which is used the same way as in getLLDPLocal to
                // merge the columns of one operation.
                foreach (SNMP_Walk_Data WD in WalkSubTree2(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.42.1.2.1.1", _GlobalTimeout, 161))
                {
                    string[] arr = Strings.Split(WD.OID, ".");
                    int Column = Conversions.ToInteger(arr[arr.Length - 2]);
                    int Index = Conversions.ToInteger(arr[arr.Length - 1]);
                    SNMP_rttMonCtrlAdminTable Entry = Entries.Find(e => e.rttMonCtrlAdminIndex == Index);
                    if (Entry == null)
                    {
                        Entry = new SNMP_rttMonCtrlAdminTable { rttMonCtrlAdminIndex = Index };
                        Entries.Add(Entry);
                    }
                    switch (Column)
                    {
                        case 2: Entry.rttMonCtrlAdminOwner = Conversions.ToString(WD.Value); break;
                        case 3: Entry.rttMonCtrlAdminTag = Conversions.ToString(WD.Value); break;
                        case 4: Entry.rttMonCtrlAdminRttType = Conversions.ToInteger(WD.Value); break;
                        case 5: Entry.rttMonCtrlAdminThreshold = Conversions.ToInteger(WD.Value); break;
                        case 6: Entry.rttMonCtrlAdminFrequency = Conversions.ToInteger(WD.Value); break;
                        case 7: Entry.rttMonCtrlAdminTimeout = Conversions.ToInteger(WD.Value); break;
                        // This is a TruthValue: 1 becomes true, and any other value becomes false.
                        case 8: Entry.rttMonCtrlAdminVerifyData = Conversions.ToInteger(WD.Value) == 1; break;
                        case 9: Entry.rttMonCtrlAdminStatus = Conversions.ToInteger(WD.Value); break;
                        case 10: Entry.rttMonCtrlAdminNvgen = Conversions.ToInteger(WD.Value) == 1; break;
                    }
                }
                return Entries;
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("getSNMP_rttMonCtrlAdminIndex2 " + IPAddress, ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Creates an IP SLA echo operation: the control row (createAndGo) with its echo
        /// settings, then its schedule.
        /// </summary>
        public SNMP_IPSLAData setSNMP_IPSLA_Monitor(string IPAddress, string readcommunity, string writecommunity, int version, SNMP_rttMonitor Monitor)
        {
            SNMP_IPSLAData Result = new SNMP_IPSLAData();
            // Every column OID below gets this leading-dot index appended.
            string Index = "." + Monitor.rttMonCtrlAdminIndex;
            Result.IPSLAIndex = Monitor.rttMonCtrlAdminIndex;
            // Result.OID points at the row-status column of the new operation.
            Result.OID = "1.3.6.1.4.1.9.9.42.1.2.1.1.9" + Index;
            const string Ctrl = "1.3.6.1.4.1.9.9.42.1.2.1.1.", Echo = "1.3.6.1.4.1.9.9.42.1.2.2.1.", Schedule = "1.3.6.1.4.1.9.9.42.1.2.5.1.";
            // The row status createAndGo (4) is sent in the same set as the settings, so the row
            // starts with them. IPAddress.Parse throws a FormatException on a malformed target
            // before anything is sent, and this method does not catch it. A null tag is sent as an
            // empty string.
            List<Vb> vbs = new List<Vb>
            {
                new Vb(new Oid(Ctrl + "9" + Index), new SnmpInt32(4)),
                new Vb(new Oid(Ctrl + "4" + Index), new SnmpInt32((int)Monitor.rttMonCtrlAdminRttType)),
                new Vb(new Oid(Ctrl + "3" + Index), new OctetStr(Monitor.rttMonCtrlAdminTag ?? "")),
                new Vb(new Oid(Ctrl + "5" + Index), new SnmpInt32(Monitor.rttMonCtrlAdminThreshold)),
                new Vb(new Oid(Ctrl + "6" + Index), new SnmpInt32(Monitor.rttMonCtrlAdminFrequency)),
                new Vb(new Oid(Ctrl + "7" + Index), new SnmpInt32(Monitor.rttMonCtrlAdminTimeout)),
                new Vb(new Oid(Ctrl + "10" + Index), new SnmpInt32(Monitor.rttMonCtrlAdminNvgen ? 1 : 2)),
                new Vb(new Oid(Echo + "1" + Index), new SnmpInt32((int)Monitor.rttMonEchoAdminProtocol)),
                new Vb(new Oid(Echo + "2" + Index), new OctetStr(System.Net.IPAddress.Parse(Monitor.rttMonEchoAdminTartgetAddress).GetAddressBytes()))
            };
            // The target port and packet size are sent only when positive; otherwise the device's
            // own values apply.
            if (Monitor.rttMonEchoAdminTargetPort > 0)
                vbs.Add(new Vb(new Oid(Echo + "5" + Index), new SnmpInt32(Monitor.rttMonEchoAdminTargetPort)));
            if (Monitor.rttMonEchoAdminPktDataRequestSize > 0)
                vbs.Add(new Vb(new Oid(Echo + "3" + Index), new SnmpInt32(Monitor.rttMonEchoAdminPktDataRequestSize)));
            SNMP_Data Created = SNMPSetValues(IPAddress, writecommunity, version, vbs.ToArray());
            // The schedule is set only when the control row was created. Its status then replaces
            // the first set's status.
            if (Created.Status)
            {
                // The start time is converted to TimeTicks with a checked cast, so a negative
                // value throws an OverflowException that this method does not catch.
                Created = SNMPSetValues(IPAddress, writecommunity, version, new[]
                {
                    new Vb(new Oid(Schedule + "1" + Index), new SnmpInt32(Monitor.rttMonScheduleAdminRttLife)),
                    new Vb(new Oid(Schedule + "3" + Index), new SnmpInt32(Monitor.rttMonScheduleAdminRowAgeout)),
                    new Vb(new Oid(Schedule + "2" + Index), new TimeTicks(checked((uint)Monitor.rttMonScheduleAdminRttStartTime)))
                });
            }
            // Result reflects the last set that ran: the creation set if it failed, otherwise the
            // schedule set.
            Result.Status = Created.Status;
            Result.StatusText = Created.StatusText;
            Result.Value = Created.Value;
            Result.DataType = Created.DataType;
            Result.ResponseTime = Created.ResponseTime;
            return Result;
        }

        /// <summary>
        /// Removes an IP SLA operation (rttMonCtrlAdminStatus destroy).
        /// </summary>
        public bool clearSNMP_IPSLA_Monitor(string IPAddress, string readcommunity, string writecommunity, int version, int IPSLAIndex)
        {
            // Setting row status 6 (destroy) removes the operation at that index. The result is
            // the set's Status.
            return SNMPSetValues(IPAddress, writecommunity, version, new[] { new Vb(new Oid("1.3.6.1.4.1.9.9.42.1.2.1.1.9." + IPSLAIndex), new SnmpInt32(6)) }).Status;
        }

        #endregion

        #region Routing and ARP

        /// <summary>
        /// The ipRouteTable as walked.
        /// </summary>
        public SNMPWalkCollection getSNMPipRoute(string IPAddress, string Community, int version)
        {
            // Rows are added exactly as walked, column by column, without being grouped into
            // routes. This method has no catch, so walk errors reach the caller.
            SNMPWalkCollection Routes = new SNMPWalkCollection();
            foreach (SNMP_Walk_Data WD in WalkSubTree2(IPAddress, Community, version, "1.3.6.1.2.1.4.21.1", _GlobalTimeout, 161))
                Routes.Add(WD);
            return Routes;
        }

        /// <summary>
        /// The ARP table (ipNetToMediaTable), one entry per ifIndex and IP address.
        /// </summary>
        public List<SNMP_ipnetToMediaTable> getSNMPipNetToMediaTable(string IPAddress, string Community, int version)
        {
            List<SNMP_ipnetToMediaTable> Entries = new List<SNMP_ipnetToMediaTable>();
            foreach (SNMP_Walk_Data WD in WalkSubTree2(IPAddress, Community, version, "1.3.6.1.2.1.4.22.1", _GlobalTimeout, 161))
            {
                // The index after the table OID is column.ifIndex.a.b.c.d. For example,
                // "2.12.10.0.0.5" gives column 2, ifIndex 12 and IP 10.0.0.5.
                string[] Index = Strings.Split(WD.OID.Substring("1.3.6.1.2.1.4.22.1.".Length), ".");
                // The ID drops the column, for example "12.10.0.0.5", so every column of one ARP
                // entry maps to the same object.
                string ID = string.Join(".", Index, 1, Index.Length - 1);
                SNMP_ipnetToMediaTable Entry = Entries.Find(e => e.ID == ID);
                if (Entry == null)
                {
                    Entry = new SNMP_ipnetToMediaTable { ID = ID, IfIndex = Conversions.ToInteger(Index[1]), IPAddress = string.Join(".", Index, 2, Index.Length - 2) };
                    Entries.Add(Entry);
                }
                switch (Index[0])
                {
                    // A raw value of exactly six bytes is formatted as a MAC address. Any other
                    // length falls back to the text value.
                    case "2": Entry.PhysAddress = WD.Raw != null && WD.Raw.Length == 6 ? mdSyslogFunctions.ByteToMacAddress(WD.Raw) : Conversions.ToString(WD.Value); break;
                    // Column 4 is the entry type, stored as a number. Other columns only create
                    // the entry.
                    case "4": Entry.NetToMediaType = Conversions.ToInteger(WD.Value); break;
                }
            }
            return Entries;
        }

        #endregion
    }
}
