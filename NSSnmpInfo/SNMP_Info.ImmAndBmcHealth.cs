/*
 * Reads hardware health from IMM/BMC management controllers over SNMP in two shapes. The walk
 * parsers take a flat list of OID/value pairs and turn it into sensor objects: each index-column
 * row creates an entry, and later name, status or value rows find their entry by the last OID
 * segment and fill one field. The two discover methods walk a subtree with WalkSubTree2 and pass
 * the rows to the matching parser. The get methods read a single sensor cell with SNMPGetData and
 * wrap it in an SNMP_Data with a Status flag and text. Every discover and get method turns a zero
 * timeout into 10000 before its request, and every method swallows exceptions through the VB
 * ProjectData calls, returning null.
 */
using System;
using System.Runtime.CompilerServices;
using System.Collections.Generic;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using PelbeVel;

namespace NSSnmpInfo
{
    public partial class SNMP_Info
    {
        /// <summary>
        /// Builds one Asset_HW_PhysicalDisk per index-column row of the disk table, then fills Name
        /// and StatusString from the name and status columns. Entries are matched by Index, so a
        /// disk's index row must come earlier in WalkData than its name or status rows. If a name
        /// row has no earlier index row, Find returns null and the assignment throws; the catch
        /// then returns null and every entry parsed so far is dropped. Null WalkData gives an empty
        /// list.
        /// </summary>
        public List<Asset_HW_PhysicalDisk> WalkTo_HW_Lenovo_IMM_Disk( List<SNMP_Walk_Data> WalkData)
        {
            // Stays null and is returned only after the catch, so any exception yields null rather
            // than the partly built list.
            List<Asset_HW_PhysicalDisk> result = default;
            // Shared by every Find predicate below. Each lambda captures this variable, and Find
            // runs straight away, so the lambda reads the value assigned just before it.
            long rowIndex;
            List<Asset_HW_PhysicalDisk> entries = new List<Asset_HW_PhysicalDisk>();
            try
            {
                if ((WalkData is object))
                {
                    foreach (var Data in WalkData)
                    {
                        {
                            // Strips one leading dot so the prefix tests below, which have none,
                            // match either OID form. The new value is written back to Data.OID, so
                            // the caller's walk list is also left without leading dots.
                            if (Data.OID.StartsWith("."))
                            {
                                Data.OID = Strings.Right(Data.OID, Data.OID.Length - 1);
                            }
                            // The last segment is the row index. For example,
                            // '1.3.6.1.4.1.19046.11.1.1.12.2.1.2.3' splits so that
                            // TmpOid[TmpOid.Length - 1] is '3'.
                            string[] TmpOid = Strings.Split(Data.OID, ".");
                            // The trailing dot makes the column number match as a whole. Without
                            // it, this column-1 prefix would also match rows from a column 10 or
                            // 11 of the same table.
                            bool isIndexColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.12.2.1.1.");
                            if (isIndexColumn)
                            {
                                var hwPhysicalDisk = new Asset_HW_PhysicalDisk();
                                // Index is taken from the cell value, not from the OID suffix. The
                                // later lookups compare the suffix against this value, so the two
                                // must agree for a row to be found. A value that cannot be
                                // converted throws, and the whole call returns null.
                                hwPhysicalDisk.Index = Conversions.ToInteger(Data.Value);
                                entries.Add(hwPhysicalDisk);
                            }
                            else
                            {
                                bool isNameColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.12.2.1.2.");
                                if (isNameColumn)
                                {
                                    // For example, suffix '3' becomes 3L and finds the entry whose
                                    // Index is 3. If two entries share an Index, Find returns the
                                    // first one added.
                                    rowIndex = Conversions.ToLong(TmpOid[TmpOid.Length - 1]);
                                    var matchesRow = new Predicate<Asset_HW_PhysicalDisk>(x => x.Index == rowIndex);
                                    var hwPhysicalDisk1 = entries.Find(matchesRow);
                                    hwPhysicalDisk1.Name = Data.Value.ToString();
                                }
                                else
                                {
                                    // Rows from any column not tested here fall through every
                                    // branch and are ignored.
                                    bool isStatusColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.12.2.1.3.");
                                    if (isStatusColumn)
                                    {
                                        rowIndex = Conversions.ToLong(TmpOid[TmpOid.Length - 1]);
                                        var matchesRow = new Predicate<Asset_HW_PhysicalDisk>(x => x.Index == rowIndex);
                                        var hwPhysicalDisk2 = entries.Find(matchesRow);
                                        hwPhysicalDisk2.StatusString = Data.Value.ToString();
                                    }
                                }
                            }
                        }
                    }

                    return entries;
                }
                else
                {
                    // Both branches return the same list; with null WalkData it has no entries.
                    return entries;
                }
            }
            catch (Exception ex)
            {
                // SetProjectError followed at once by ClearProjectError records the VB Err state
                // and clears it again, so the exception leaves no trace. Control then falls
                // through to the null return below.
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }

            return result;
        }

        /// <summary>
        /// Uses the same index-then-lookup scheme as the disk parser, over the fan table. Status is
        /// taken from column 10 rather than 3, which is the same column the BMC fan getter further
        /// down reads one cell from. The same ordering rule and the same null-on-exception result
        /// apply.
        /// </summary>
        public List<Asset_HW_FAN> WalkTo_HW_Lenovo_IMM_FAN( List<SNMP_Walk_Data> WalkData)
        {
            List<Asset_HW_FAN> result = default;
            long rowIndex;
            List<Asset_HW_FAN> entries = new List<Asset_HW_FAN>();
            try
            {
                if ((WalkData is object))
                {
                    foreach (var Data in WalkData)
                    {
                        {
                            if (Data.OID.StartsWith("."))
                            {
                                Data.OID = Strings.Right(Data.OID, Data.OID.Length - 1);
                            }
                            string[] TmpOid = Strings.Split(Data.OID, ".");
                            // In this table the index column is 1 and the status column is 10, so
                            // the trailing dot is what keeps status rows such as '...3.2.1.10.2'
                            // out of this index branch.
                            bool isIndexColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.3.2.1.1.");
                            if (isIndexColumn)
                            {
                                var hwFAN = new Asset_HW_FAN();
                                hwFAN.Index = Conversions.ToInteger(Data.Value);
                                entries.Add(hwFAN);
                            }
                            else
                            {
                                bool isNameColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.3.2.1.2.");
                                if (isNameColumn)
                                {
                                    // Converts the OID suffix to a long and finds the entry whose
                                    // Index matches. A missing entry makes the next line throw.
                                    rowIndex = Conversions.ToLong(TmpOid[TmpOid.Length - 1]);
                                    var matchesRow = new Predicate<Asset_HW_FAN>(x => x.Index == rowIndex);
                                    var hwFAN1 = entries.Find(matchesRow);
                                    hwFAN1.Name = Data.Value.ToString();
                                }
                                else
                                {
                                    // Column 10 here, unlike the disk table's column 3. Rows from
                                    // the other fan columns are skipped.
                                    bool isStatusColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.3.2.1.10.");
                                    if (isStatusColumn)
                                    {
                                        rowIndex = Conversions.ToLong(TmpOid[TmpOid.Length - 1]);
                                        var matchesRow = new Predicate<Asset_HW_FAN>(x => x.Index == rowIndex);
                                        var hwFAN2 = entries.Find(matchesRow);
                                        hwFAN2.StatusString = Data.Value.ToString();
                                    }
                                }
                            }
                        }
                    }

                    return entries;
                }
                else
                {
                    // Null WalkData gives an empty list, not null.
                    return entries;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }

            // Reached only after a caught exception, so the result is null.
            return result;
        }

        /// <summary>
        /// Uses the same scheme over the voltage table, with a fourth field. The value column (3)
        /// is parsed into a long Value, and status comes from column 11. The index row must still
        /// come first for each sensor. Any conversion failure on any row makes the whole call
        /// return null.
        /// </summary>
        public List<Asset_HW_Voltage> WalkTo_HW_Lenovo_IMM_Voltage( List<SNMP_Walk_Data> WalkData)
        {
            List<Asset_HW_Voltage> result = default;
            long rowIndex;
            List<Asset_HW_Voltage> entries = new List<Asset_HW_Voltage>();
            try
            {
                if ((WalkData is object))
                {
                    foreach (var Data in WalkData)
                    {
                        {
                            if (Data.OID.StartsWith("."))
                            {
                                Data.OID = Strings.Right(Data.OID, Data.OID.Length - 1);
                            }
                            string[] TmpOid = Strings.Split(Data.OID, ".");
                            // The trailing dot keeps rows from columns 10 and 11, including the
                            // status column, out of this column-1 branch.
                            bool isIndexColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.2.2.1.1.");
                            if (isIndexColumn)
                            {
                                var hwVoltage = new Asset_HW_Voltage();
                                hwVoltage.Index = Conversions.ToInteger(Data.Value);
                                entries.Add(hwVoltage);
                            }
                            else
                            {
                                bool isNameColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.2.2.1.2.");
                                if (isNameColumn)
                                {
                                    // Row lookup by OID suffix, as in the other parsers. For
                                    // example, '...2.2.1.2.5' updates the entry whose Index is 5.
                                    rowIndex = Conversions.ToLong(TmpOid[TmpOid.Length - 1]);
                                    var matchesRow = new Predicate<Asset_HW_Voltage>(x => x.Index == rowIndex);
                                    var hwVoltage1 = entries.Find(matchesRow);
                                    hwVoltage1.Name = Data.Value.ToString();
                                }
                                else
                                {
                                    bool isValueColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.2.2.1.3.");
                                    if (isValueColumn)
                                    {
                                        rowIndex = Conversions.ToLong(TmpOid[TmpOid.Length - 1]);
                                        var matchesRow = new Predicate<Asset_HW_Voltage>(x => x.Index == rowIndex);
                                        var hwVoltage2 = entries.Find(matchesRow);
                                        // Conversions.ToLong accepts either a number or a numeric
                                        // string in Data.Value. A reading that cannot be converted
                                        // throws, and the list built so far is lost.
                                        hwVoltage2.Value = Conversions.ToLong(Data.Value);
                                    }
                                    else
                                    {
                                        // Column 11 holds the status text for this table, so the
                                        // getter for the same table reads this column.
                                        bool isStatusColumn = Data.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.2.2.1.11.");
                                        if (isStatusColumn)
                                        {
                                            rowIndex = Conversions.ToLong(TmpOid[TmpOid.Length - 1]);
                                            var matchesRow = new Predicate<Asset_HW_Voltage>(x => x.Index == rowIndex);
                                            var hwVoltage3 = entries.Find(matchesRow);
                                            hwVoltage3.StatusString = Data.Value.ToString();
                                        }
                                    }
                                }
                            }
                        }
                    }

                    // Sensors that never got a name, value or status row are still returned, with
                    // those fields at their defaults.
                    return entries;
                }
                else
                {
                    return entries;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }

            // Null only after an exception.
            return result;
        }

        /// <summary>
        /// Walks the voltage subtree and parses it. The walk root stops above the table entry, so
        /// the walk can bring back rows outside the voltage columns; the parser's prefix tests
        /// discard them. The method returns null when the walk returns null, when the parser
        /// returns null, or when anything throws.
        /// </summary>
        public List<Asset_HW_Voltage> SNMP_HW_Discover_Lenovo_IMM_Voltage( string IPAddress,  DeviceCredential Cred)
        {
            object result = default;
            List<SNMP_Walk_Data> WalkData = default;
            try
            {
                // A zero timeout becomes 10000 before the request; any other value is passed
                // through unchanged. The same default appears in every request method here.
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // The credential's read community, protocol version, timeout and port all go to
                // the walk unchanged apart from the timeout default.
                WalkData = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.2", Cred.Timeout, Cred.Port);
                if ((WalkData is object))
                {
                    result = WalkTo_HW_Lenovo_IMM_Voltage(WalkData);
                    // Casts the object-typed result back to the list. The parser's own
                    // null-on-exception result passes straight through.
                    return (List<Asset_HW_Voltage>)result;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Makes sure a failure inside the walk or the cast returns null.
                result = null;
                ProjectData.ClearProjectError();
            }
            finally
            {
                // Clearing the local has no effect on the list already returned.
                WalkData = null;
            }

            return (List<Asset_HW_Voltage>)result;
        }

        /// <summary>
        /// Works the same way as the voltage discover method, but the walk starts at the fan
        /// table's entry node. Only fan columns come back, and the parser reads three of them.
        /// </summary>
        public List<Asset_HW_FAN> SNMP_HW_Discover_Lenovo_IMM_FAN( string IPAddress,  DeviceCredential Cred)
        {
            object result = default;
            List<SNMP_Walk_Data> WalkData = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // Every parser prefix ('...3.2.1.1.', '...3.2.1.2.', '...3.2.1.10.') lies under
                // this root, so the walk covers all the columns the fan parser uses.
                WalkData = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.3.2.1", Cred.Timeout, Cred.Port);
                if ((WalkData is object))
                {
                    result = WalkTo_HW_Lenovo_IMM_FAN(WalkData);
                    return (List<Asset_HW_FAN>)result;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                result = null;
                ProjectData.ClearProjectError();
            }
            finally
            {
                WalkData = null;
            }

            // Null when the walk returned null or something threw.
            return (List<Asset_HW_FAN>)result;
        }

        /// <summary>
        /// Reads column 11 of a voltage table under a different root from the BMC getters, for the
        /// row given by VoltageIndex, and wraps it. There are three outcomes: an SNMP_Data with
        /// Status true and the copied type, value and OID; an SNMP_Data with Status false and a
        /// message when SNMPGetData returns null; or null when anything throws.
        /// </summary>
        public SNMP_Data getSNMPHWH_IBM_IMM_Voltage( string IPAddress,  DeviceCredential Cred,  string VoltageIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // VoltageIndex is appended as text with no checks. For example, '4' gives
                // '1.3.6.1.4.1.2.3.51.3.1.2.2.1.11.4'. An index with several segments is appended
                // as given.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.2.2.1.11." + VoltageIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    // GetObjectValue returns a boxed copy when Value is a boxed value type, so
                    // Sresult does not share that box with tmpResult.
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    // DataLoss 0 and the text 'TRUE' go with Status true. Status is the flag the
                    // failure branch also sets.
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    // On failure, DataType, Value and OID keep their defaults; only Status and
                    // StatusText are set.
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get IBM IMM Voltage Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                // result was never assigned, so an exception returns null instead of a Status
                // false object.
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            // Null only when the try block threw.
            return (SNMP_Data)result;
        }

        /// <summary>
        /// Wraps the result the same way as the voltage getter, reading column 11 of the
        /// temperature table under the same root. TempIndex is appended to the column OID as given.
        /// </summary>
        public SNMP_Data getSNMPHWH_IBM_IMM_Temp( string IPAddress,  DeviceCredential Cred,  string TempIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // For example, TempIndex '1' reads '1.3.6.1.4.1.2.3.51.3.1.1.2.1.11.1'.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.1.2.1.11." + TempIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get IBM IMM Temperature Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// The same wrapper over the fan table under this root. It reads column 10, the same column
        /// number the fan walk parser uses for status under the other root.
        /// </summary>
        public SNMP_Data getSNMPHWH_IBM_IMM_Fan( string IPAddress,  DeviceCredential Cred,  string FanIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // FanIndex is appended without conversion, so its text must already be the row
                // suffix.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.3.2.1.10." + FanIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get IBM IMM Fan Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// The same wrapper, reading column 6 of the power supply table under this root.
        /// </summary>
        public SNMP_Data getSNMPHWH_IBM_IMM_PSU( string IPAddress,  DeviceCredential Cred,  string PSUIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.11.2.1.6." + PSUIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get IBM IMM PSU Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// The same wrapper, reading column 3 of the disk table under this root. Column 3 is the
        /// number the disk walk parser stores as StatusString under the other root.
        /// </summary>
        public SNMP_Data getSNMPHWH_IBM_IMM_Disk( string IPAddress,  DeviceCredential Cred,  string DiskIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.12.2.1.3." + DiskIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get IBM IMM Disk Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// The same wrapper, but the success branch never assigns DataLoss. It keeps whatever value
        /// SNMP_Data has on construction.
        /// </summary>
        public SNMP_Data getSNMPHWH_IBM_IMM_Mem( string IPAddress,  DeviceCredential Cred,  string MemIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // Reads column 8 of a table under '...5.21', with MemIndex appended as the row
                // suffix.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.2.3.51.3.1.5.21.1.8." + MemIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    // DataLoss is not set here, unlike in the voltage, temperature, fan, PSU and
                    // disk getters.
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get IBM IMM Memory Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// Reads one cell of the same voltage table the voltage walk parser fills. Column 11 is the
        /// column that parser stores in StatusString. When a sensor's Index equals its OID row
        /// suffix, passing that Index here reads the status of the same sensor. The outcomes match
        /// the other getters: Status true, Status false with a message, or null on an exception.
        /// </summary>
        public SNMP_Data getSNMPHW_Lenovo_BMC_Voltage( string IPAddress,  DeviceCredential Cred,  string VoltageIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // For example, VoltageIndex '3' gives '1.3.6.1.4.1.19046.11.1.1.2.2.1.11.3', the
                // same OID whose walk row would set StatusString on entry 3.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.2.2.1.11." + VoltageIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get Lenovo BMC Voltage Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// The same wrapper for column 11 of the temperature table under this root. No walk parser
        /// here reads this table.
        /// </summary>
        public SNMP_Data getSNMPHW_Lenovo_BMC_Temp( string IPAddress,  DeviceCredential Cred,  string TempIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // TempIndex is appended as given to the column prefix.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.1.2.1.11." + TempIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get Lenovo BMC Temperature Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// Reads column 10 of the fan table, which the fan walk parser also reads into
        /// StatusString. Index values from SNMP_HW_Discover_Lenovo_IMM_FAN's output line up with
        /// this column when they equal the OID suffix.
        /// </summary>
        public SNMP_Data getSNMPHW_Lenovo_BMC_Fan( string IPAddress,  DeviceCredential Cred,  string FanIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // For example, FanIndex '2' gives '1.3.6.1.4.1.19046.11.1.1.3.2.1.10.2'.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.3.2.1.10." + FanIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get Lenovo BMC Fan Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// The same wrapper for column 6 of the power supply table under this root.
        /// </summary>
        public SNMP_Data getSNMPHW_Lenovo_BMC_PSU( string IPAddress,  DeviceCredential Cred,  string PSUIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.11.2.1.6." + PSUIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get Lenovo BMC PSU Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// Reads column 3 of the disk table, the column WalkTo_HW_Lenovo_IMM_Disk puts in
        /// StatusString, for the row given by DiskIndex.
        /// </summary>
        public SNMP_Data getSNMPHW_Lenovo_BMC_Disk( string IPAddress,  DeviceCredential Cred,  string DiskIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.12.2.1.3." + DiskIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.DataLoss = 0;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get Lenovo BMC Disk Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// The same wrapper for column 8 of the memory table. As in the other memory getter,
        /// DataLoss is not assigned on success.
        /// </summary>
        public SNMP_Data getSNMPHW_Lenovo_BMC_Mem( string IPAddress,  DeviceCredential Cred,  string MemIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // MemIndex is appended as the row suffix under '...5.21.1.8'.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.5.21.1.8." + MemIndex, Cred.Timeout);
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get Lenovo BMC Memory Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            return (SNMP_Data)result;
        }

        /// <summary>
        /// The same wrapper for column 11 under '...5.20', with the row given by CPUIndex. DataLoss
        /// is left unassigned on success, as in the memory getters.
        /// </summary>
        public SNMP_Data getSNMPHW_Lenovo_BMC_CPU( string IPAddress,  DeviceCredential Cred,  string CPUIndex)
        {
            object result = default;
            SNMP_Walk_Data tmpResult = default;
            SNMP_Data Sresult = default;
            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // Uses the caller's index against the processor column.
                tmpResult = SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.5.20.1.11." + CPUIndex, Cred.Timeout);
                // A null reply produces a Status false object with a CPU message, not a null
                // return.
                if ((tmpResult is object))
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = true;
                    Sresult.DataType = tmpResult.DataType;
                    Sresult.Value = RuntimeHelpers.GetObjectValue(tmpResult.Value);
                    Sresult.OID = tmpResult.OID;
                    Sresult.StatusText = "TRUE";
                    return Sresult;
                }
                else
                {
                    Sresult = new SNMP_Data();
                    Sresult.Status = false;
                    Sresult.StatusText = "Failed to get Lenovo BMC CPU Health";
                    return Sresult;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                tmpResult = null;
            }

            // Reached only after a caught exception, so the result is null.
            return (SNMP_Data)result;
        }
    }
}
