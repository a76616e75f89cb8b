/*
 * Builds hardware inventory from SNMP. Discovery methods fill in a default timeout on Cred, walk
 * one table subtree with WalkSubTree2 and pass the rows to a matching WalkTo_ converter. Each
 * converter strips a leading dot from each row OID and picks the table column by OID prefix. One
 * column creates list entries, and later columns find an entry by the row index (the last OID arc)
 * and set a field on it. Two other methods read a single power-supply status with SNMPGetData and
 * build storage monitor configurations from a three-column SNMPGetNextArray. Exceptions are caught
 * and cleared, and the method returns null or, for the storage ID, an empty string.
 */
namespace NSSnmpInfo
{
    using PelbeVel;
    using Microsoft.VisualBasic;
    using Microsoft.VisualBasic.CompilerServices;
    using Org.Snmp.Snmp_pp;
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;

    public partial class SNMP_Info
    {
        /// <summary>
        /// Converts walk rows of one power-supply table into entries. Column 1 and column 2 rows
        /// each add a new entry. Column 3 rows set Status and column 4 rows set PSUType on the
        /// first entry with the same index. Rows from any other column are ignored.
        /// </summary>
        public List<Asset_HW_PowerSupply> WalkTo_HW_Cisco_PSU(List<SNMP_Walk_Data> WalkData)
        {
            List<Asset_HW_PowerSupply> powerSupplies;
            // A null WalkData skips the loop, so the result is this empty list, not null.
            List<Asset_HW_PowerSupply> lst = new List<Asset_HW_PowerSupply>();
            try
            {
                if (!Information.IsNothing(WalkData))
                {
                    // The enumerator is declared outside the try so the finally block can dispose
                    // it even when a row throws partway through.
                    List<SNMP_Walk_Data>.Enumerator enumerator = default(List<SNMP_Walk_Data>.Enumerator);
                    try
                    {
                        enumerator = WalkData.GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            long index;
                            SNMP_Walk_Data current = enumerator.Current;
                            // The leading dot is removed and written back into the row itself, so
                            // the prefix tests below and later users of WalkData see the OID
                            // without it.
                            if (current.OID.StartsWith(".")) current.OID = Strings.Right(current.OID, current.OID.Length - 1);
                            // A limit of -1 keeps every arc. For example
                            // "1.3.6.1.4.1.9.9.13.1.5.1.3.2" splits so that the last element is
                            // "2", the row index.
                            string[] keys = Strings.Split(current.OID, ".", -1, CompareMethod.Binary);
                            // The trailing dot in each prefix stops column 1 from also matching
                            // rows of a column such as 11 or 12.
                            if (current.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.5.1.1."))
                            {
                                Asset_HW_PowerSupply supply = new Asset_HW_PowerSupply();
                                // For column 1, the index comes from the row value, not from the
                                // OID suffix as in the other columns.
                                supply.Index = Conversions.ToInteger(current.Value);
                                lst.Add(supply);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.5.1.2."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PowerSupply namedSupply = new Asset_HW_PowerSupply();
                                // The checked cast throws OverflowException for an index above
                                // int.MaxValue. The catch turns that into a null result.
                                namedSupply.Index = checked((int)index);
                                namedSupply.Name = current.Value.ToString();
                                lst.Add(namedSupply);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.5.1.3."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                // List.Find returns the first entry whose Index matches, so the
                                // status goes on the earliest entry added for that index. If no
                                // entry matches, Find returns null, and the next line throws
                                // NullReferenceException, which makes the whole method return
                                // null.
                                Asset_HW_PowerSupply listedSupply = lst.Find(new Predicate<Asset_HW_PowerSupply>(psu => psu.Index == index));
                                // The value is converted to long first and then narrowed with a
                                // checked cast, so a status outside the int range also ends in the
                                // catch.
                                listedSupply.Status = checked((int)Conversions.ToLong(current.Value));
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.5.1.4."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PowerSupply listedSupply = lst.Find(new Predicate<Asset_HW_PowerSupply>(psu => psu.Index == index));
                                // Like the status column, this lookup needs an entry with the same
                                // index to be added earlier in the walk. Rows in OID order put
                                // columns 1 and 2 before columns 3 and 4.
                                listedSupply.PSUType = Conversions.ToInteger(current.Value);
                            }
                        }
                    }
                    finally
                    {
                        enumerator.Dispose();
                    }
                }
                // powerSupplies is only assigned here or in the catch, so every path sets it
                // before the return.
                powerSupplies = lst;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Any failure drops entries already built and returns null, not a partial list.
                powerSupplies = null;
                ProjectData.ClearProjectError();
            }
            return powerSupplies;
        }

        /// <summary>
        /// Walks the fan table subtree and converts it with WalkTo_HW_Cisco_FAN. It returns null
        /// when the walk gives null or when anything throws.
        /// </summary>
        public List<Asset_HW_FAN> SNMP_HW_Discover_Cisco_FAN(string IPAddress, DeviceCredential Cred)
        {
            List<Asset_HW_FAN> list = null;
            List<SNMP_Walk_Data> walkData = null;
            try
            {
                // A zero timeout is replaced by 0x2710 (10000) and written into Cred itself, so
                // later uses of the same Cred see the new value.
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 0x2710;
                }
                // A port of zero or below falls back to 0xa1, which is 161, the standard SNMP
                // agent port. The Dell discoveries below pass Cred.Port through unchanged.
                if (Cred.Port <= 0)
                {
                    Cred.Port = 0xa1;
                }
                // The walk root has no trailing column number, so rows from every column of the
                // table come back in one list.
                walkData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.9.9.13.1.4", Cred.Timeout, Cred.Port);
                // Without this check, a null walk would still reach the converter, which would
                // return an empty list. With it, a null walk leaves list null.
                if (!Information.IsNothing(walkData))
                {
                    list = this.WalkTo_HW_Cisco_FAN(walkData);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                list = null;
                ProjectData.ClearProjectError();
            }
            finally
            {
                // Clearing walkData in finally runs on both the success and the exception path.
                walkData = null;
            }
            return list;
        }

        /// <summary>
        /// Same scheme as the power-supply converter, with three columns. Columns 1 and 2 each add
        /// an entry, and column 3 sets Status on the first entry with a matching index. On failure
        /// it returns null.
        /// </summary>
        public List<Asset_HW_FAN> WalkTo_HW_Cisco_FAN(List<SNMP_Walk_Data> WalkData)
        {
            List<Asset_HW_FAN> fans;
            List<Asset_HW_FAN> lst = new List<Asset_HW_FAN>();
            try
            {
                // index is declared outside the loop and captured by the Find lambdas. This works
                // because Find runs at once, before index changes on the next row.
                long index;
                List<SNMP_Walk_Data>.Enumerator enumerator = default(List<SNMP_Walk_Data>.Enumerator);
                if (!Information.IsNothing(WalkData))
                {
                    try
                    {
                        enumerator = WalkData.GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            SNMP_Walk_Data current = enumerator.Current;
                            if (current.OID.StartsWith("."))
                            {
                                current.OID = Strings.Right(current.OID, current.OID.Length - 1);
                            }
                            string[] keys = Strings.Split(current.OID, ".", -1, CompareMethod.Binary);
                            // The trailing dot matters: without it, "…4.1.1" would also match rows
                            // of column 10 or higher.
                            if (current.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.4.1.1."))
                            {
                                Asset_HW_FAN item = new Asset_HW_FAN
                                {
                                    Index = Conversions.ToInteger(current.Value)
                                };
                                lst.Add(item);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.4.1.2."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_FAN namedFan = new Asset_HW_FAN
                                {
                                    Index = checked((int) index),
                                    Name = current.Value.ToString()
                                };
                                lst.Add(namedFan);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.9.9.13.1.4.1.3."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                // A missing entry makes Find return null, and setting Status on it
                                // throws, so the method returns null.
                                Asset_HW_FAN listedFan = lst.Find(new Predicate<Asset_HW_FAN>(fan => fan.Index == index));
                                listedFan.Status = checked((int) Conversions.ToLong(current.Value));
                            }
                        }
                    }
                    finally
                    {
                        enumerator.Dispose();
                    }
                }
                fans = lst;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                fans = null;
                ProjectData.ClearProjectError();
            }
            return fans;
        }

        /// <summary>
        /// Reads one status value for the given power-supply index with a single get, not a walk,
        /// and wraps it in an SNMP_Data.
        /// </summary>
        public SNMP_Data getSNMPHWH_Cisco_PSU_HealthState(string IPAddress, DeviceCredential Cred, string PSUIndex)
        {
            // result stays null unless one of the two branches below runs, so an exception gives
            // null rather than a failed SNMP_Data.
            SNMP_Data result = null;
            SNMP_Data health = null;
            SNMP_Walk_Data reading = null;
            try
            {
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 0x2710;
                }
                // PSUIndex is appended as the row index of column 3. For example, "2" reads
                // "1.3.6.1.4.1.9.9.13.1.5.1.3.2". No port is passed here, and the Cred.Port
                // default seen in the fan discovery is not applied.
                reading = this.SNMPGetData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.9.9.13.1.5.1.3." + PSUIndex, Cred.Timeout);
                // A null reply gives an SNMP_Data with Status false. That differs from an
                // exception, which leaves result null.
                if (!Information.IsNothing(reading))
                {
                    health = new SNMP_Data();
                    health.Status = true;
                    health.DataType = reading.DataType;
                    // GetObjectValue copies a boxed value type so the result does not share the
                    // box with reading.
                    health.Value = RuntimeHelpers.GetObjectValue(reading.Value);
                    health.OID = reading.OID;
                    // StatusText "TRUE" goes with Status true. The failure branch pairs Status
                    // false with a message instead.
                    health.StatusText = "TRUE";
                    result = health;
                }
                else
                {
                    health = new SNMP_Data();
                    health.Status = false;
                    health.StatusText = "Failed to get Cisco PSU Health";
                    result = health;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            finally
            {
                // reading is cleared in finally on every path, including after an exception.
                reading = null;
            }
            return result;
        }

        /// <summary>
        /// Requests three columns together through SNMPGetNextArray and turns each returned row
        /// into a storage-table monitor. Only element 0 of each row is used: its OID supplies the
        /// monitor's OID suffix and its value the Description.
        /// </summary>
        public ArrayList DiscoverHostResoucesEquallogic(string IPAddress, string Community, int Version)
        {
            ArrayList list;
            try
            {
                SNMPMonitorConfiguration monitor;
                // monitors gathers one configuration per returned row, and an empty rows list
                // gives an empty, non-null result.
                ArrayList monitors = new ArrayList();
                ArrayList columns = new ArrayList();
                // The columns are added in a fixed order, and the loop below depends on it,
                // because element 0 of each returned row is taken to be the first column.
                SNMP_Data_Value column = new SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.1.1.4", SNMP_DataType.sInteger, null);
                columns.Add(column);
                column = new SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.1.1.8", SNMP_DataType.sInteger, null);
                columns.Add(column);
                column = new SNMP_Data_Value("1.3.6.1.4.1.12740.5.1.7.7.1.13", SNMP_DataType.sInteger, null);
                columns.Add(column);
                // 0x1388 is 5000 and 0xa1 is 161. The timeout and port are fixed here rather than
                // taken from a credential, and Version is passed through unchanged.
                ArrayList rows = this.SNMPGetNextArray(IPAddress, Community, Version, columns, 0x1388, 3, 0xa1);
                if (Information.IsNothing(rows))
                {
                    // A null reply gives null, the same as an exception, so callers cannot tell
                    // the two apart from the return value.
                    list = null;
                }
                else
                {
                    IEnumerator enumerator = null;
                    try
                    {
                        enumerator = rows.GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            // Each element is assumed to be a Vb array in the order of columns, so
                            // element 0 is the first requested column. A different element type
                            // throws InvalidCastException, and the method returns null.
                            Vb[] current = (Vb[]) enumerator.Current;
                            // MonAgentType is always SNMP1_V2 whatever Version was passed in, and
                            // every monitor starts with Active set to true.
                            monitor = new SNMPMonitorConfiguration {
                                MonAgentType = MonitorAgentType.SNMP1_V2,
                                MonType = MonitorType.StorageTable,
                                OID = this.getStorageID_EQUALLOGIC(current[0].Oid.ToString()),
                                Description = current[0].Value.ToString(),
                                Active = true
                            };
                            monitors.Add(monitor);
                        }
                    }
                    finally
                    {
                        // ArrayList's enumerator may not implement IDisposable, so it is disposed
                        // only after a type check.
                        if (enumerator is IDisposable)
                        {
                            ((IDisposable) enumerator).Dispose();
                        }
                    }
                    list = monitors;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Unlike the other methods here, this one reports the error through
                // ReturnErrorEvent before returning null. The null-conditional call skips the
                // report when no handler is attached.
                ReturnErrorEvent?.Invoke("DiscoverHostResoucesEqualogic", ex.Message.ToString());
                list = null;
                ProjectData.ClearProjectError();
            }
            return list;
        }

        /// <summary>
        /// Gets the row-index part of a column OID by removing the first column's prefix and then
        /// the separating dot.
        /// </summary>
        private string getStorageID_EQUALLOGIC(string Oid)
        {
            string storageID;
            try
            {
                // Every occurrence of the prefix is replaced (count -1). For example,
                // "1.3.6.1.4.1.12740.5.1.7.1.1.4.1.5" becomes ".1.5".
                string str = Strings.Replace(Oid, "1.3.6.1.4.1.12740.5.1.7.1.1.4", "", 1, -1, CompareMethod.Binary);
                // Dropping the first character turns ".1.5" into "1.5". If the OID was exactly the
                // prefix, str is empty and Right is given -1, which throws ArgumentException and
                // reaches the catch.
                str = Strings.Right(str, str.Length - 1);
                storageID = str;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Any failure gives an empty string. That empty string then becomes the monitor
                // OID instead of stopping the loop.
                storageID = "";
                ProjectData.ClearProjectError();
            }
            return storageID;
        }

        /// <summary>
        /// Walks the memory table subtree with Cred's port as given and converts the rows with
        /// WalkTo_HW_DelliDrac_Memory.
        /// </summary>
        public List<Asset_HW_Memory> SNMP_HW_Discover_DelliDrac_Memory(string IPAddress, DeviceCredential Cred)
        {
            List<Asset_HW_Memory> list = null;
            List<SNMP_Walk_Data> walkData = null;
            try
            {
                if (Cred.Timeout == 0)
                {
                    // As in the fan discovery, the default timeout is written back into Cred.
                    Cred.Timeout = 0x2710;
                }
                walkData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.1100.50.1", Cred.Timeout, Cred.Port);
                if (!Information.IsNothing(walkData))
                {
                    list = this.WalkTo_HW_DelliDrac_Memory(walkData);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                list = null;
                ProjectData.ClearProjectError();
            }
            finally
            {
                walkData = null;
            }
            return list;
        }

        /// <summary>
        /// Column 2 rows create entries keyed by their value. All other listed columns fill fields
        /// on an existing entry by the OID suffix. Unlike the walks above, a failure returns null
        /// through memoryModules without an explicit assignment.
        /// </summary>
        public List<Asset_HW_Memory> WalkTo_HW_DelliDrac_Memory(List<SNMP_Walk_Data> WalkData)
        {
            List<Asset_HW_Memory> lst = new List<Asset_HW_Memory>();
            List<Asset_HW_Memory> memoryModules = null;
            try
            {
                List<SNMP_Walk_Data>.Enumerator enumerator = default(List<SNMP_Walk_Data>.Enumerator);
                if (!Information.IsNothing(WalkData))
                {
                    try
                    {
                        enumerator = WalkData.GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            long index;
                            SNMP_Walk_Data current = enumerator.Current;
                            if (current.OID.StartsWith("."))
                            {
                                current.OID = Strings.Right(current.OID, current.OID.Length - 1);
                            }
                            string[] keys = Strings.Split(current.OID, ".", -1, CompareMethod.Binary);
                            // Column 1 rows are skipped outright. Rows from columns not listed
                            // below also fall through without effect.
                            if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.1.1."))
                            {
                                continue;
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.2.1."))
                            {
                                // Column 2 is the only column that creates entries. Its value
                                // becomes Index, and the other columns match that value against
                                // their own OID suffix.
                                Asset_HW_Memory item = new Asset_HW_Memory
                                {
                                    Index = Conversions.ToInteger(current.Value)
                                };
                                lst.Add(item);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.8.1."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                // The lookup depends on column 2 rows coming earlier in the walk
                                // than the columns that look up entries. In OID order, column 2
                                // precedes columns 5 to 23. A missing match throws and makes the
                                // method return null.
                                Asset_HW_Memory module = lst.Find(new Predicate<Asset_HW_Memory>(memory => memory.Index == index));
                                module.Name = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.10.1."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_Memory module = lst.Find(new Predicate<Asset_HW_Memory>(memory => memory.Index == index));
                                module.BankLocation = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.14.1."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_Memory module = lst.Find(new Predicate<Asset_HW_Memory>(memory => memory.Index == index));
                                // Size and Speed go through VB conversions, so a value that cannot
                                // be read as a number throws and ends the whole conversion.
                                module.Size = Conversions.ToLong(current.Value);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.15.1."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_Memory module = lst.Find(new Predicate<Asset_HW_Memory>(memory => memory.Index == index));
                                module.Speed = Conversions.ToInteger(current.Value);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.21.1."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_Memory module = lst.Find(new Predicate<Asset_HW_Memory>(memory => memory.Index == index));
                                module.Manufacturer = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.22.1."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_Memory module = lst.Find(new Predicate<Asset_HW_Memory>(memory => memory.Index == index));
                                module.Partnumber = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.23.1."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_Memory module = lst.Find(new Predicate<Asset_HW_Memory>(memory => memory.Index == index));
                                // Conversions.ToString is used here where the other columns call
                                // Value.ToString(). This is the only string column not converted
                                // through Value.ToString().
                                module.SerialNumber = Conversions.ToString(current.Value);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.4.1100.50.1.5.1."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_Memory module = lst.Find(new Predicate<Asset_HW_Memory>(memory => memory.Index == index));
                                module.Status = Conversions.ToInteger(current.Value);
                            }
                        }
                    }
                    finally
                    {
                        enumerator.Dispose();
                    }
                }
                // This is the only assignment of memoryModules in the try, so any exception leaves
                // it at its initial null.
                memoryModules = lst;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            return memoryModules;
        }

        /// <summary>
        /// Walks the physical-disk table subtree and converts the rows with
        /// WalkTo_HW_DelliDrac_Disk. A null walk or any exception gives null.
        /// </summary>
        public List<Asset_HW_PhysicalDisk> SNMP_HW_Discover_DelliDrac_Disk(string IPAddress, DeviceCredential Cred)
        {
            List<Asset_HW_PhysicalDisk> list = null;
            List<SNMP_Walk_Data> walkData = null;
            try
            {
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 0x2710;
                }
                walkData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1", Cred.Timeout, Cred.Port);
                if (!Information.IsNothing(walkData))
                {
                    list = this.WalkTo_HW_DelliDrac_Disk(walkData);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                list = null;
                ProjectData.ClearProjectError();
            }
            finally
            {
                walkData = null;
            }
            return list;
        }

        /// <summary>
        /// Column 1 rows create disk entries from their value. Columns 2, 3, 6, 7, 8, 11, 54 and 24
        /// set fields on the entry with the matching row index. As in the memory converter, disks
        /// keeps its initial null when anything throws.
        /// </summary>
        public List<Asset_HW_PhysicalDisk> WalkTo_HW_DelliDrac_Disk(List<SNMP_Walk_Data> WalkData)
        {
            List<Asset_HW_PhysicalDisk> disks = null;
            List<Asset_HW_PhysicalDisk> lst = new List<Asset_HW_PhysicalDisk>();
            try
            {
                long index;
                List<SNMP_Walk_Data>.Enumerator enumerator = default(List<SNMP_Walk_Data>.Enumerator);
                if (!Information.IsNothing(WalkData))
                {
                    try
                    {
                        enumerator = WalkData.GetEnumerator();
                        while (enumerator.MoveNext())
                        {
                            SNMP_Walk_Data current = enumerator.Current;
                            if (current.OID.StartsWith("."))
                            {
                                current.OID = Strings.Right(current.OID, current.OID.Length - 1);
                            }
                            string[] keys = Strings.Split(current.OID, ".", -1, CompareMethod.Binary);
                            if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.1."))
                            {
                                Asset_HW_PhysicalDisk item = new Asset_HW_PhysicalDisk
                                {
                                    Index = Conversions.ToInteger(current.Value)
                                };
                                lst.Add(item);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.2."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                // Find needs the column 1 row for this index to come earlier in
                                // the walk. A missing entry throws NullReferenceException and the
                                // result becomes null.
                                Asset_HW_PhysicalDisk drive = lst.Find(new Predicate<Asset_HW_PhysicalDisk>(disk => disk.Index == index));
                                drive.Name = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.3."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PhysicalDisk drive = lst.Find(new Predicate<Asset_HW_PhysicalDisk>(disk => disk.Index == index));
                                drive.Manufacturer = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.6."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PhysicalDisk drive = lst.Find(new Predicate<Asset_HW_PhysicalDisk>(disk => disk.Index == index));
                                drive.PartNumber = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.7."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PhysicalDisk drive = lst.Find(new Predicate<Asset_HW_PhysicalDisk>(disk => disk.Index == index));
                                drive.SerialNumber = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.8."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PhysicalDisk drive = lst.Find(new Predicate<Asset_HW_PhysicalDisk>(disk => disk.Index == index));
                                drive.Type = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.11."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PhysicalDisk drive = lst.Find(new Predicate<Asset_HW_PhysicalDisk>(disk => disk.Index == index));
                                // Size is read as long, and Status below as int. A value outside
                                // those ranges throws and gives a null result.
                                drive.Size = Conversions.ToLong(current.Value);
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.54."))
                            {
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PhysicalDisk drive = lst.Find(new Predicate<Asset_HW_PhysicalDisk>(disk => disk.Index == index));
                                drive.BayLocation = current.Value.ToString();
                            }
                            else if (current.OID.StartsWith("1.3.6.1.4.1.674.10892.5.5.1.20.130.4.1.24."))
                            {
                                // The branch order does not affect matching, because each prefix
                                // ends in a distinct column number followed by a dot. So column 24
                                // can be tested after column 54.
                                index = Conversions.ToLong(keys[keys.Length - 1]);
                                Asset_HW_PhysicalDisk drive = lst.Find(new Predicate<Asset_HW_PhysicalDisk>(disk => disk.Index == index));
                                drive.Status = Conversions.ToInteger(current.Value);
                            }
                        }
                    }
                    finally
                    {
                        enumerator.Dispose();
                    }
                }
                // An empty or null WalkData reaches here and returns an empty list.
                disks = lst;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            return disks;
        }

        /// <summary>
        /// Walks a power-supply table subtree with the same timeout default and unchanged port as
        /// the other Dell discoveries. The rows are handed to WalkTo_HW_DelliDrac_PSU.
        /// </summary>
        public List<Asset_HW_PowerSupply> SNMP_HW_Discover_DelliDrac_PSU(string IPAddress, DeviceCredential Cred)
        {
            List<Asset_HW_PowerSupply> list = null;
            List<SNMP_Walk_Data> walkData = null;
            try
            {
                if (Cred.Timeout == 0)
                {
                    Cred.Timeout = 0x2710;
                }
                // The walk root has no column number, so all columns of the table come back in one
                // list for the converter to sort out.
                walkData = this.WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.674.10892.5.4.600.12.1", Cred.Timeout, Cred.Port);
                if (!Information.IsNothing(walkData))
                {
                    list = this.WalkTo_HW_DelliDrac_PSU(walkData);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                list = null;
                ProjectData.ClearProjectError();
            }
            finally
            {
                // As in the other discoveries, walkData is cleared in finally whether the walk
                // succeeded or threw.
                walkData = null;
            }
            return list;
        }
    }
}
