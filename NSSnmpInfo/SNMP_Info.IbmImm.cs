/*
 * Pulls hardware tables from a management controller over SNMP and turns their rows into asset
 * lists for memory, power supplies, temperatures, disks, fans and voltages, and also reads one
 * value for a load balancer. Each Discover method sets a default timeout, walks one subtree with
 * WalkSubTree2 and passes the rows to its matching WalkTo parser. Each parser creates one asset
 * for every column 1 value. It then attaches later columns to that asset by matching the last OID
 * arc against its Index, so column 1 rows must come first in the walk. In the parsers, any
 * exception turns the whole result into null instead of a partial list.
 */
using System;
using System.Collections.Generic;
using System.Net;
using Microsoft.VisualBasic;
using PelbeVel;
using SnmpComp;

namespace NSSnmpInfo
{
    public partial class SNMP_Info
    {
        #region "IBM IMM Memory"
        // ------------------------ Function to Discover IBM IMM Memory ------------------

        public List<Asset_HW_Memory> SNMP_HW_Discover_IBM_IMM_Memory(string IPAddress, DeviceCredential Cred)
        {
            // Stays null unless the walk returns data, so a null walk result reaches the caller as
            // null, not as an empty list.
            List<Asset_HW_Memory> functionReturnValue = default;


            List<SNMP_Walk_Data> tmpData = default;

            // IP-MIB::RFC2011-MIB::IBM-SNMP-MIB mgmt-hw-mem-mod-mib group                                             
            //    .iso (1).org (3).dod (6).internet (1).private (4).enterprises (1).ibm (2).ibmProd (3).mgmt-hw-mem-mod (51).mgmt-hw-mem-mod-mib (3).mgmt-hw-mem-mod-objs (1).mhmm-memorygrp (5).mhmm-memoryTable (21).mhmmMemoryEntry (1)
            //    OID = 1.3.6.1.4.1.2.3.51.3.1.5.21.1

            try
            {
                // A zero timeout counts as unset and is replaced with 10000 milliseconds-style
                // default on Cred.Timeout before the walk; any nonzero value is passed through
                // unchanged.
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 10000;
                }

                // Walks from the memory table entry, so every returned OID carries a column number
                // and then a row index after this base. The port is taken from the credential.
                tmpData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.5.21.1", Cred.Timeout, Cred.Port);
                // Only a non-null walk result is parsed; an empty list still goes through the
                // parser and comes back as an empty list.
                if (Information.IsNothing(tmpData) == false)
                {
                    functionReturnValue = this.WalkTo_HW_IBM_IMM_Memory(tmpData);
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
                // Catches failures from the walk itself or from a null Cred; the parser never
                // throws here because it swallows its own exceptions.
                functionReturnValue = null;
                return functionReturnValue;
            }
            finally
            {
                // Only drops the local reference; the list already handed back is unaffected.
                tmpData = null;
            }
            // Reached only when the walk returned null, so the result is null.
            return functionReturnValue;
        }
        //-------------------------------------- WalkTo IBM_IMM_Memory -------------------------------------------
        public List<Asset_HW_Memory> WalkTo_HW_IBM_IMM_Memory(List<SNMP_Walk_Data> WalkData)
        {
            // Stays null until the loop has finished. If any row throws, the empty catch below
            // leaves it null and the method returns null, dropping the rows gathered so far.
            List<Asset_HW_Memory> functionReturnValue = default;
            var tempList = new List<Asset_HW_Memory>();

            try
            {
                // Unlike the walk-failure path in the Discover method, a null input here yields an
                // empty list, not null.
                if (Information.IsNothing(WalkData) == false)
                {

                    string[] oidParts;
                    foreach (var tmpWalk in WalkData)
                    {
                        long tmpIndex;
                        // Walk OIDs may start with a dot, and dropping the first character makes
                        // them line up with the dot-free prefixes below. The change is written
                        // into the walk entry itself, so the caller's list also sees the shortened
                        // OID.
                        if (tmpWalk.OID.StartsWith("."))
                        {
                            tmpWalk.OID = Strings.Right(tmpWalk.OID, tmpWalk.OID.Length - 1);
                        }
                        // The last part is the row index. For example,
                        // 1.3.6.1.4.1.2.3.51.3.1.5.21.1.2.3 splits so that its final element is 3.
                        oidParts = tmpWalk.OID.Split('.');
               

                        // Column 1 holds each row's own index, and its value, not the OID suffix,
                        // becomes the Index that later columns look up. The trailing dot in the
                        // prefix stops this branch from also matching column numbers that begin
                        // with 1.
                        if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.5.21.1.1."))
                        {
                            var tmpAsset = new Asset_HW_Memory();

                            // .iso (1).org (3).dod (6).internet (1).private (4).enterprises (1).ibm (2).ibmProd (3).mgmt-hw-mem-mod (51).mgmt-hw-mem-mod-mib (3).mgmt-hw-mem-mod-objs (1).mhmm-memorygrp (5).mhmm-memoryTable (21).mhmmMemoryEntry (1).mhmmMemoryIndex (1)
                            // 1.3.6.1.4.1.2.3.51.3.1.5.21.1.1.{mhmmMemoryReadingIndex} '  : OID = 1.3.6.1.4.1.2.3.51.3.1.5.21.1.1

                            tmpAsset.Index = Convert.ToInt32(tmpWalk.Value);
                            // Assets are created only here; later columns only fill in assets that
                            // already exist and never add new ones.
                            tempList.Add(tmpAsset);

                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.5.21.1.2."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.5.21.1.2.{mhmmMemoryReadingIndex} '  : OID = 1.3.6.1.4.1.2.3.51.3.1.5.21.1.2

                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            // Find scans the list from the start, so each attached value costs one
                            // pass over the assets made so far. This relies on the column 1
                            // entries having come earlier in the walk, which holds when rows
                            // arrive in OID order.
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            tmpAsset.Name = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.5.21.1.4."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.5.21.1.4.{mhmmMemoryReadingIndex} '  : OID = 1.3.6.1.4.1.2.3.51.3.1.5.21.1.4

                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            tmpAsset.SerialNumber = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.5.21.1.8."))
                        {
                            // .iso (1).org (3).dod (6).internet (1).private (4).enterprises (1).ibm (2).ibmProd (3).mgmt-hw-mem-mod (51).mgmt-hw-mem-mod-mib (3).mgmt-hw-mem-mod-objs (1).mhmm-memorygrp (5).mhmm-memoryTable (21).mhmmMemoryEntry (1).mhmmMemoryOperational (8)
                            // 1.3.6.1.4.1.2.3.51.3.1.5.21.1.8.{mhmmMemoryReadingIndex} '  : OID = 1.3.6.1.4.1.2.3.51.3.1.5.21.1.8

                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // Columns not named in these branches, such as column 3, fall through
                            // every test and are ignored.
                            tmpAsset.StatusString = tmpWalk.Value.ToString();


                        }
                    }

                    // Fields whose column never appeared in the walk keep the values a new
                    // Asset_HW_Memory starts with.
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }
                else
                {
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
            }
            // Reached only after an exception was swallowed, so the result is null.
            return functionReturnValue;
        }


        #endregion

        #region "IBM IMM PSU"
        // ------------------------ Function to Discover IBM IMM PSU ------------------

        public List<Asset_HW_PowerSupply> SNMP_HW_Discover_IBM_IMM_PSU(string IPAddress, DeviceCredential Cred)
        {
            // Same contract as the memory discovery: null on walk failure or exception, otherwise
            // whatever the parser returns.
            List<Asset_HW_PowerSupply> functionReturnValue = default;


            List<SNMP_Walk_Data> tmpData = default;

            // IP-MIB::RFC2011-MIB::IBM-SNMP-MIB mgmt-hw-pow-mod-mib group                                             
            //    .iso (1).org (3).dod (6).internet (1).private (4).enterprises (1).ibm (2).ibmProd (3).mgmt-hw-pow-mod (51).mgmt-hw-pow-mod-mib (3).mgmt-hw-pow-mod-objs (1).mhpm-power-mod-grp (11).mhpm-power-mod-table (2).mhpm-power-mod-entry (1)
            //    OID = 1.3.6.1.4.1.2.3.51.3.1.11.2.1

            try
            {
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 10000;
                }

                // Walks from the power module table entry; the timeout default above is applied
                // first so the walk never gets zero.
                tmpData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.11.2.1", Cred.Timeout, Cred.Port);
                if (Information.IsNothing(tmpData) == false)
                {
                    functionReturnValue = this.WalkTo_HW_IBM_IMM_PSU(tmpData);
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
                // Any exception from the walk or a null Cred ends here and returns null.
                functionReturnValue = null;
                return functionReturnValue;
            }
            finally
            {
                tmpData = null;
            }
            return functionReturnValue;
        }
        //-------------------------------------- WalkTo IBM_IMM_PSU -------------------------------------------
        public List<Asset_HW_PowerSupply> WalkTo_HW_IBM_IMM_PSU(List<SNMP_Walk_Data> WalkData)
        {
            // Set only after the loop succeeds, so an exception on any row makes the method return
            // null.
            List<Asset_HW_PowerSupply> functionReturnValue = default;
            var tempList = new List<Asset_HW_PowerSupply>();

            try
            {

                // A null input skips the loop and gives an empty list.
                if (Information.IsNothing(WalkData) == false)
                {

                    string[] oidParts;
                    foreach (var tmpWalk in WalkData)
                    {
                        long tmpIndex;

                        if (tmpWalk.OID.StartsWith("."))
                        {
                            // Strips one leading dot in place, so the entry's OID stays shortened
                            // for the caller afterwards.
                            tmpWalk.OID = Strings.Right(tmpWalk.OID, tmpWalk.OID.Length - 1);
                        }
                        oidParts = tmpWalk.OID.Split('.');
                        // Matches only column 1 rows; the trailing dot keeps higher column numbers
                        // that start with 1 out of this branch.
                        if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.1."))
                        {
            
                            // .iso (1).org (3).dod (6).internet (1).private (4).enterprises (1).ibm (2).ibmProd (3).mgmt-hw-pow-mod (51).mgmt-hw-pow-mod-mib (3).mgmt-hw-pow-mod-objs (1).mhpm-power-mod-grp (11).mhpm-power-mod-table (2).mhpm-power-mod-entry (1).mhpm-power-mod-idx (1)
                            //    1.3.6.1.4.1.2.3.51.3.1.11.2.1.1.{mhpm-power-mod-idx}   : OID = 1.3.6.1.4.1.2.3.51.3.1.11.2.1.1
                            var tmpAsset = new Asset_HW_PowerSupply();

                            // The column 1 value is used as the key, and later columns must match
                            // it through their last OID arc.
                            tmpAsset.Index = Convert.ToInt32(tmpWalk.Value);
                            tempList.Add(tmpAsset);
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.2."))
                        {
                            //    1.3.6.1.4.1.2.3.51.3.1.11.2.1.2.{mhpm-power-mod-idx}   : OID = 1.3.6.1.4.1.2.3.51.3.1.11.2.1.2
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            // For example, .1.3.6.1.4.1.2.3.51.3.1.11.2.1.2.2 loses its leading
                            // dot, its last part 2 becomes tmpIndex 2, and the asset whose column
                            // 1 value was 2 gets this Name.
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            tmpAsset.Name = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.3."))
                        {

                            //    1.3.6.1.4.1.2.3.51.3.1.11.2.1.3.{mhpm-power-mod-idx}   : OID = 1.3.6.1.4.1.2.3.51.3.1.11.2.1.3
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // Column 3 fills Partnumber. Column 4 has no branch, so its rows are
                            // skipped.
                            tmpAsset.Partnumber = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.5."))
                        {
                            //    1.3.6.1.4.1.2.3.51.3.1.11.2.1.5.{mhpm-power-mod-idx}   : OID = 1.3.6.1.4.1.2.3.51.3.1.11.2.1.5
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // Column 5 fills SerialNumber by the same index lookup.
                            tmpAsset.SerialNumber = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.11.2.1.6."))
                        {
                            // .iso (1).org (3).dod (6).internet (1).private (4).enterprises (1).ibm (2).ibmProd (3).mgmt-hw-pow-mod (51).mgmt-hw-pow-mod-mib (3).mgmt-hw-pow-mod-objs (1).mhpm-power-mod-grp (11).mhpm-power-mod-table (2).mhpm-power-mod-entry (1).mhpm-power-mod-operational (6)
                            //    1.3.6.1.4.1.2.3.51.3.1.11.2.1.6.{mhpm-power-mod-idx}   : OID = 1.3.6.1.4.1.2.3.51.3.1.11.2.1.6
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            tmpAsset.StatusString = tmpWalk.Value.ToString();


                        }
                    }

                    // Returns every asset built from column 1, including any whose other columns
                    // never arrived.
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }
                else
                {
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
            }
            // Reached only after an exception in the loop, returning null.
            return functionReturnValue;
        }

        #endregion

        #region "IBM IMM Temp"
        // ------------------------ Function to Discover IBM IMM Temp ------------------

        public List<Asset_HW_Temp> SNMP_HW_Discover_IBM_IMM_Temp(string IPAddress, DeviceCredential Cred)
        {
            // Null when the walk gives nothing or throws; otherwise the parser's list.
            List<Asset_HW_Temp> functionReturnValue = default;


            List<SNMP_Walk_Data> tmpData = default;

            // IP-MIB::RFC2011-MIB::IBM-SNMP-MIB mgmt-hw-temp-mod-mib group                                             
            //  .1.3.6.1.4.1.2.3.51.3.1.1.2.1.1.1 = INTEGER: 1
            //  .1.3.6.1.4.1.2.3.51.3.1.1.2.1.1.2 = STRING: "System"
            //  OID = 1.3.6.1.4.1.2.3.51.3.1.1.2.1

            try
            {
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 10000;
                }

                // Walks from the temperature table entry, so each OID after this base is a column
                // number followed by a row index.
                tmpData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.1.2.1", Cred.Timeout, Cred.Port);
                if (Information.IsNothing(tmpData) == false)
                {
                    functionReturnValue = this.WalkTo_HW_IBM_IMM_Temp(tmpData);
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
                functionReturnValue = null;
                return functionReturnValue;
            }
            finally
            {
                tmpData = null;
            }
            return functionReturnValue;
        }
        //-------------------------------------- WalkTo IBM_IMM_Temp -------------------------------------------
        public List<Asset_HW_Temp> WalkTo_HW_IBM_IMM_Temp(List<SNMP_Walk_Data> WalkData)
        {
            // Stays null until all rows are parsed, so a bad value anywhere discards the whole
            // list.
            List<Asset_HW_Temp> functionReturnValue = default;
            var tempList = new List<Asset_HW_Temp>();

            try
            {

                if (Information.IsNothing(WalkData) == false)
                {
                    string[] oidParts;
                    foreach (var tmpWalk in WalkData)
                    {
                        long tmpIndex;
                        if (tmpWalk.OID.StartsWith("."))
                        {
                            tmpWalk.OID = Strings.Right(tmpWalk.OID, tmpWalk.OID.Length - 1);
                        }
                        oidParts = tmpWalk.OID.Split('.');

                        // The trailing dot matters here. Without it,
                        // 1.3.6.1.4.1.2.3.51.3.1.1.2.1.11.4 would also start with the column 1
                        // prefix and wrongly create a new asset from the column 11 row.
                        if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.1.2.1.1."))
                        {
                            var tmpAsset = new Asset_HW_Temp();
                            tmpAsset.Index = Convert.ToInt32(tmpWalk.Value);
                            tempList.Add(tmpAsset);
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.1.2.1.2."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.1.2.1.2
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            // The index comes from the OID suffix, while column 1 assets took
                            // theirs from the column 1 value, so the two must agree for Find to
                            // hit.
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            tmpAsset.Name = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.1.2.1.3."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.1.2.1.3
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // The reading is converted to an int. A value that Convert.ToInt32
                            // cannot handle throws, and the empty catch then turns the whole
                            // result into null.
                            tmpAsset.Value = Convert.ToInt32(tmpWalk.Value);
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.1.2.1.11."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.1.2.1.11
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // Column 11, not column 4 through 10, supplies the status text; those
                            // middle columns are ignored.
                            tmpAsset.StatusString = tmpWalk.Value.ToString();


                        }
                    }

                    // The returned list keeps the order in which column 1 rows arrived.
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }
                else
                {
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
            }
            return functionReturnValue;
        }

        #endregion

        #region "IBM IMM Disk"
        // ------------------------ Function to Discover IBM IMM Disk ------------------

        public List<Asset_HW_PhysicalDisk> SNMP_HW_Discover_IBM_IMM_Disk(string IPAddress, DeviceCredential Cred)
        {
            // Null when the walk gives nothing or throws.
            List<Asset_HW_PhysicalDisk> functionReturnValue = default;


            List<SNMP_Walk_Data> tmpData = default;

            // IP-MIB::RFC2011-MIB::IBM-SNMP-MIB mgmt-hw-phys-disk-mod-mib group                                             
            // .1.3.6.1.4.1.2.3.51.3.1.12.2.1.1.1 = INTEGER: 1
            // .1.3.6.1.4.1.2.3.51.3.1.12.2.1.1.2 = INTEGER: 0
            // .1.3.6.1.4.1.2.3.51.3.1.12.2.1.1.3 = STRING: "CPU1"
            // .1.3.6.1.4.1.2.3.51.3.1.12.2.1.1.4 = STRING: "Processor"
            // .1.3.6.1.4.1.2.3.51.3.1.12.2.1.1.5 = INTEGER: 4
            // .1.3.6.1.4.1.2.3.51.3.1.12.2.1.1.6 = INTEGER: 0
            // .1.3.6.1.4.1.2.3.51.3.1.12.2.1.1.7 = INTEGER: 1


            //    OID = 1.3.6.1.4.1.2.3.51.3.1.12.2.1

            try
            {
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 10000;
                }

                // Walks from the disk table entry, with the timeout default already applied.
                tmpData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.12.2.1", Cred.Timeout, Cred.Port);
                if (Information.IsNothing(tmpData) == false)
                {
                    functionReturnValue = this.WalkTo_HW_IBM_IMM_Disk(tmpData);
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
                functionReturnValue = null;
                return functionReturnValue;
            }
            finally
            {
                tmpData = null;
            }
            return functionReturnValue;
        }
        //-------------------------------------- WalkTo IBM_IMM_Disk -------------------------------------------
        public List<Asset_HW_PhysicalDisk> WalkTo_HW_IBM_IMM_Disk(List<SNMP_Walk_Data> WalkData)
        {
            List<Asset_HW_PhysicalDisk> functionReturnValue = default;
            var tempList = new List<Asset_HW_PhysicalDisk>();

            try
            {
                if (Information.IsNothing(WalkData) == false)
                {
                    // Declared outside the loop here, but each branch that uses tmpIndex assigns
                    // it before reading it, so no value carries over between rows.
                    long tmpIndex;
                    string[] oidParts;

                    foreach (var tmpWalk in WalkData)
                    {
                        if (tmpWalk.OID.StartsWith("."))
                        {
                            tmpWalk.OID = Strings.Right(tmpWalk.OID, tmpWalk.OID.Length - 1);
                        }
                        oidParts = tmpWalk.OID.Split('.');


                        // Column 1 creates the disk asset, and its value becomes the Index that
                        // columns 2 and 3 look up.
                        if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.12.2.1.1."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.12.2.1.1
                            var tmpAsset = new Asset_HW_PhysicalDisk();
                            tmpAsset.Index = Convert.ToInt32(tmpWalk.Value);
                            tempList.Add(tmpAsset);
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.12.2.1.2."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.12.2.1.2
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            tmpAsset.Name = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.12.2.1.3."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.12.2.1.3
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // Column 3 fills StatusString. Columns after 3 match no branch and are
                            // ignored.
                            tmpAsset.StatusString = tmpWalk.Value.ToString();


                        }
                    }

                    // Returns all disks created from column 1, and every field not covered by
                    // columns 2 or 3 keeps its default.
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }
                else
                {
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
            }
            return functionReturnValue;
        }

        #endregion

        #region "IBM IMM FAN"
        // ------------------------ Function to Discover IBM IMM FAN ------------------

        public List<Asset_HW_FAN> SNMP_HW_Discover_IBM_IMM_FAN(string IPAddress, DeviceCredential Cred)
        {
            // Null on walk failure or exception; otherwise the parsed fan list.
            List<Asset_HW_FAN> functionReturnValue = default;


            List<SNMP_Walk_Data> tmpData = default;

            // IP-MIB::RFC2011-MIB::IBM-SNMP-MIB mgmt-hw-fan-mod-mib group                                             
            // .1.3.6.1.4.1.2.3.51.3.1.3.2.1.1.1 = INTEGER: 1
            // .1.3.6.1.4.1.2.3.51.3.1.3.2.1.1.10 = INTEGER: 1
            // .1.3.6.1.4.1.2.3.51.3.1.3.2.1.1.2 = STRING: "Fan 1 Pwr 1"

            //    OID = 1.3.6.1.4.1.2.3.51.3.1.3.2.1

            try
            {
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 10000;
                }

                // Walks from the fan table entry; the base must end before the column number so
                // the prefixes below can select columns.
                tmpData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.3.2.1", Cred.Timeout, Cred.Port);
                if (Information.IsNothing(tmpData) == false)
                {
                    functionReturnValue = this.WalkTo_HW_IBM_IMM_FAN(tmpData);
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
                functionReturnValue = null;
                return functionReturnValue;
            }
            finally
            {
                tmpData = null;
            }
            return functionReturnValue;
        }
        //-------------------------------------- WalkTo IBM_IMM_FAN -------------------------------------------
        public List<Asset_HW_FAN> WalkTo_HW_IBM_IMM_FAN(List<SNMP_Walk_Data> WalkData)
        {
            List<Asset_HW_FAN> functionReturnValue = default;
            var tempList = new List<Asset_HW_FAN>();

            try
            {
                if (Information.IsNothing(WalkData) == false)
                {
                    string[] oidParts;
                    foreach (var tmpWalk in WalkData)
                    {
                        long tmpIndex;
                        if (tmpWalk.OID.StartsWith("."))
                        {
                            tmpWalk.OID = Strings.Right(tmpWalk.OID, tmpWalk.OID.Length - 1);
                        }
                        oidParts = tmpWalk.OID.Split('.');

                        // The trailing dot separates column 1 from column 10. For example,
                        // 1.3.6.1.4.1.2.3.51.3.1.3.2.1.10.1 does not start with this prefix, so it
                        // reaches the column 10 branch instead.
                        if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.3.2.1.1."))
                        {
                            var tmpAsset = new Asset_HW_FAN();
                            tmpAsset.Index = Convert.ToInt32(tmpWalk.Value);
                            tempList.Add(tmpAsset);
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.3.2.1.2."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.3.2.1.2
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            // Looks up the fan whose column 1 value equals the last OID part and
                            // gives it a Name.
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            tmpAsset.Name = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.3.2.1.10."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.3.2.1.10
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // Column 10 supplies the status text. Columns 3 to 9 have no branch
                            // and are skipped.
                            tmpAsset.StatusString = tmpWalk.Value.ToString();


                        }
                    }

                    functionReturnValue = tempList;
                    return functionReturnValue;
                }
                else
                {
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
            }
            // Reached only after an exception in the loop, giving null.
            return functionReturnValue;
        }

        #endregion

        #region "IBM IMM Voltage"
        // ------------------------ Function to Discover IBM IMM Voltage ------------------

        public List<Asset_HW_Voltage> SNMP_HW_Discover_IBM_IMM_Voltage(string IPAddress, DeviceCredential Cred)
        {
            // Null on walk failure or exception.
            List<Asset_HW_Voltage> functionReturnValue = default;


            List<SNMP_Walk_Data> tmpData = default;

            // IP-MIB::RFC2011-MIB::IBM-SNMP-MIB mgmt-hw-volt-mod-mib group                                             
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.1 = INTEGER: 1
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.10 = INTEGER: 1
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.2 = STRING: "12 V_Riser1"
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.3 = INTEGER: 11794
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.4 = INTEGER: 11278
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.5 = INTEGER: 10726
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.6 = INTEGER: 10700
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.7 = INTEGER: 1185
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.8 = INTEGER: 0
            // .1.3.6.1.4.1.2.3.51.3.1.2.2.1.1.9 = STRING: "VOLTS_DC"

            //    OID = 1.3.6.1.4.1.2.3.51.3.1.2

            try
            {
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 10000;
                }

                // This base ends one level above the table entry that the parser tests, so the
                // walk can return more rows than the voltage table. Anything outside the four
                // column prefixes below falls through and is ignored.
                tmpData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.2", Cred.Timeout, Cred.Port);
                if (Information.IsNothing(tmpData) == false)
                {
                    functionReturnValue = this.WalkTo_HW_IBM_IMM_Voltage(tmpData);
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
                functionReturnValue = null;
                return functionReturnValue;
            }
            finally
            {
                tmpData = null;
            }
            return functionReturnValue;
        }
        //-------------------------------------- WalkTo IBM_IMM_Voltage -------------------------------------------
        public List<Asset_HW_Voltage> WalkTo_HW_IBM_IMM_Voltage(List<SNMP_Walk_Data> WalkData)
        {
            // Set only after the loop completes, so a conversion error on any row yields null.
            List<Asset_HW_Voltage> functionReturnValue = default;
            var tempList = new List<Asset_HW_Voltage>();
            try
            {

                if (Information.IsNothing(WalkData) == false)
                {
                    string[] oidParts;
                    foreach (var tmpWalk in WalkData)
                    {
                        long tmpIndex;
                        if (tmpWalk.OID.StartsWith("."))
                        {
                            tmpWalk.OID = Strings.Right(tmpWalk.OID, tmpWalk.OID.Length - 1);
                        }
                        oidParts = tmpWalk.OID.Split('.');

                        // Column 1 creates each voltage asset, and the trailing dot keeps columns
                        // 10 and 11 out of this branch.
                        if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.2.2.1.1."))
                        {

                            var tmpAsset = new Asset_HW_Voltage();
                            tmpAsset.Index = Convert.ToInt32(tmpWalk.Value);
                            tempList.Add(tmpAsset);
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.2.2.1.2."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.2.2.1.2
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            // The OID suffix gives the row index, for example 3 for an OID ending
                            // in .2.3, and the asset with Index 3 gets the Name.
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            tmpAsset.Name = tmpWalk.Value.ToString();
                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.2.2.1.3."))
                        {

                            // 1.3.6.1.4.1.2.3.51.3.1.2.2.1.3
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // Unlike the temperature reading, this value is converted to a long.
                            // An entry that cannot be converted throws, and the whole list is
                            // lost.
                            tmpAsset.Value = Convert.ToInt64(tmpWalk.Value);

                        }
                        else if (tmpWalk.OID.StartsWith("1.3.6.1.4.1.2.3.51.3.1.2.2.1.11."))
                        {
                            // 1.3.6.1.4.1.2.3.51.3.1.2.2.1.11
                            tmpIndex = Convert.ToInt64(oidParts[oidParts.Length - 1]);
                            var tmpAsset = tempList.Find(x => x.Index == tmpIndex);
                            // Column 11 gives the status text. Columns 4 to 10 match no branch.
                            tmpAsset.StatusString = tmpWalk.Value.ToString();


                        }
                    }

                    // Returns the assets in column 1 order, with missing columns left at their
                    // defaults.
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }
                else
                {
                    functionReturnValue = tempList;
                    return functionReturnValue;
                }

            }
            catch (Exception ex)
            {
            }
            return functionReturnValue;
        }

        #endregion

        #region "LoadBalance Kemp "
        // ---------------------------------- function to get Kemp CPU Status ------------------

        public SNMP_Data getSNMPKemp_CPU(string IPAddress, DeviceCredential Cred)
        {
            // Always replaced by a new SNMP_Data before returning, so the caller never gets null
            // from this method.
            SNMP_Data result = default;
            try
            {
                if (Cred.Timeout == 0)
                {

                    // The default here is 5000, half of what the table walks above use.
                    Cred.Timeout = 5000;
                }


                // A single GET rather than a walk; unlike the walks, no port is passed.
                var reading = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2021.10.1.3.2", Cred.Timeout);

                // A null reading is reported through Status false and a message, not as an
                // exception.
                if (Information.IsNothing(reading) == false)
                {
                    result = new SNMP_Data();
                    result.Status = true;
                    result.DataType = reading.DataType;
                    result.Value = reading.Value;
                    result.OID = reading.OID;
                    // The success text is the literal TRUE, matching Status true.
                    result.StatusText = "TRUE";
                    return result;
                }
                else
                {
                    result = new SNMP_Data();
                    result.Status = false;
                    result.StatusText = "Failed to get Kemp CPU Utilization";
                    return result;
                }
            }
            catch (Exception ex)
            {
                result = new SNMP_Data();
                result.Status = false;
                // The exception message is appended so the caller can tell a thrown failure from
                // the plain null-reading case.
                result.StatusText = "Failed to get Kemp CPU Utilization : " + ex.Message.ToString();
                return result;
            }
            finally
            {
                // Clearing result here does not change what the caller receives, because the
                // return value is already captured when finally runs.
                result = null;
            }
        }
        #endregion
    }


}
