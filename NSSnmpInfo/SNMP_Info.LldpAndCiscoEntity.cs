/*
 * Turns lists of SNMP walk rows (OID plus value) into typed records: LLDP-MIB remote neighbour
 * rows, SNMPv2-MIB system group scalars and ENTITY-MIB physical entity rows. It also offers two
 * entry points that walk a device subtree with WalkSubTree2 and pass the result to a parser. The
 * table parsers follow one pattern. A row object is created when a "first" column OID is seen.
 * Later columns find that row by the index taken from the trailing OID components, so the walk
 * data must list the creating column before the others. Failures are swallowed and surface to the
 * caller only as a null return, or for getCiscoEntityTable also as a ReturnErrorEvent call.
 */
using System;
using System.Collections.Generic;
using PelbeVel;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace NSSnmpInfo
{
    public partial class SNMP_Info
    {
        /// <summary>
        /// Builds one SNMP_lldpRemTable per remote neighbour. The last two OID components give the
        /// key: the second-to-last is lldpRemLocalPortNum and the last is lldpRemIndex. For
        /// example, "1.0.8802.1.1.2.1.4.1.1.4.0.12.3" makes a row with port 12 and index 3. OIDs
        /// are matched here exactly as given, with no leading-dot stripping, unlike the other two
        /// parsers. An empty input list gives an empty list.
        /// </summary>
        public List<SNMP_lldpRemTable> WalkToLLDP(List<SNMP_Walk_Data> WalkData)
        {
            try
            {
                List<SNMP_lldpRemTable> LLDP_LIST = new List<SNMP_lldpRemTable>();
                foreach (SNMP_Walk_Data WD in WalkData)
                {
                    checked
                    {
                        // The split runs for every row, including rows that match no prefix, but
                        // its parts are only read inside the matched branches.
                        string[] arr = Strings.Split(WD.OID, ".");

                        // Only the chassis-subtype column (column 4) creates rows, so every other
                        // column is ignored for any key that has not yet appeared here. A repeated
                        // subtype OID for the same key appends a second row, and later columns
                        // update only the first, because List.Find returns the first match.
                        if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.4."))
                        {
                            // chassistype
                            SNMP_lldpRemTable temp = new SNMP_lldpRemTable()
                            {
                                lldpRemChassisIdSubtype = (LldpChassisIdSubtype)Conversions.ToInteger(WD.Value),
                                lldpRemLocalPortNum = Conversions.ToInteger(arr[arr.Length - 2]),
                                lldpRemIndex = Conversions.ToInteger(arr[arr.Length - 1])
                            };

                            LLDP_LIST.Add(temp);
                        }
                        else if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.5."))
                        {
                            // lldpRemChassisId
                            long ID = Conversions.ToLong(arr[arr.Length - 1]);
                            long Port = Conversions.ToLong(arr[arr.Length - 2]);
                            // The non-short-circuit & evaluates both comparisons. The long ID and
                            // Port compare against the row's integer fields after widening. Find
                            // returns null when no row has that key, and the value is then
                            // dropped.
                            SNMP_lldpRemTable Temp = LLDP_LIST.Find(row => row.lldpRemIndex == ID & row.lldpRemLocalPortNum == Port);
                            if (!Information.IsNothing(Temp))
                            {
                                if (!string.IsNullOrEmpty(Conversions.ToString(WD.Value)))
                                {
                                    // How the chassis ID is decoded depends on the subtype stored
                                    // earlier from column 4. This is another reason the subtype
                                    // must precede the ID in the walk.
                                    switch (Temp.lldpRemChassisIdSubtype)
                                    {
                                        case LldpChassisIdSubtype.macAddress:
                                            {
                                                // For the macAddress subtype the raw bytes in WD.Raw
                                                // are used rather than the textual Value.
                                                Temp.lldpRemChassisId = PelbeVel.mdSyslogFunctions.ByteToMacAddress(WD.Raw);
                                                break;
                                            }

                                        default:
                                            {
                                                var encoding = new System.Text.UTF8Encoding();
                                                // For any other subtype, Value is expected to be
                                                // Base64 text and is decoded to bytes and then read
                                                // as UTF-8. Input that is not valid Base64 throws
                                                // FormatException, which discards the whole list and
                                                // makes the method return null.
                                                Temp.lldpRemChassisId = encoding.GetString(System.Convert.FromBase64String(Conversions.ToString(WD.Value)));
                                                break;
                                            }
                                    }

                                }
                                else
                                {
                                    // An empty or null value is stored as an empty string, so the
                                    // field is written for every matched chassis-ID row.
                                    Temp.lldpRemChassisId = "";
                                }
                            }

                        }
                        else if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.6."))
                        {
                            // lldpRemPortIdSubtype
                            long ID = Conversions.ToLong(arr[arr.Length - 1]);
                            long Port = Conversions.ToLong(arr[arr.Length - 2]);
                            // The port ID subtype is cast straight from the integer value. Any
                            // number becomes an enum value even if it has no named member.
                            SNMP_lldpRemTable Temp = LLDP_LIST.Find(row => row.lldpRemIndex == ID & row.lldpRemLocalPortNum == Port);
                            if (!Information.IsNothing(Temp))
                                Temp.lldpRemPortIdSubtype = (LldpPortIdSubtype)Conversions.ToInteger(WD.Value);
                        }
                        else if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.7."))
                        {
                            // lldpRemPortId
                            long ID = Conversions.ToLong(arr[arr.Length - 1]);
                            long Port = Conversions.ToLong(arr[arr.Length - 2]);
                            SNMP_lldpRemTable Temp = LLDP_LIST.Find(row => row.lldpRemIndex == ID & row.lldpRemLocalPortNum == Port);
                            if (!Information.IsNothing(Temp))
                            {
                                // The port ID is stored as-is, without trimming, while the
                                // description, system name and system description below are
                                // trimmed.
                                if (!string.IsNullOrEmpty(Conversions.ToString(WD.Value)))
                                    Temp.lldpRemPortId = Conversions.ToString(WD.Value);
                                else
                                {
                                    Temp.lldpRemPortId = "";
                                }
                            }

                        }
                        else if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.8."))
                        {
                            // lldpRemPortDesc
                            long ID = Conversions.ToLong(arr[arr.Length - 1]);
                            long Port = Conversions.ToLong(arr[arr.Length - 2]);
                            SNMP_lldpRemTable Temp = LLDP_LIST.Find(row => row.lldpRemIndex == ID & row.lldpRemLocalPortNum == Port);
                            if (!Information.IsNothing(Temp))
                            {
                                // Strings.Trim removes leading and trailing spaces from the
                                // agent's text before storing it.
                                if (!string.IsNullOrEmpty(Conversions.ToString(WD.Value)))
                                    Temp.lldpRemPortDesc = Strings.Trim(Conversions.ToString(WD.Value));
                                else
                                {
                                    Temp.lldpRemPortDesc = "";
                                }
                            }

                        }
                        else if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.9."))
                        {
                            // lldpRemSysName
                            long ID = Conversions.ToLong(arr[arr.Length - 1]);
                            long Port = Conversions.ToLong(arr[arr.Length - 2]);
                            SNMP_lldpRemTable Temp = LLDP_LIST.Find(row => row.lldpRemIndex == ID & row.lldpRemLocalPortNum == Port);
                            if (!Information.IsNothing(Temp))
                            {
                                if (!string.IsNullOrEmpty(Conversions.ToString(WD.Value)))
                                    Temp.lldpRemSysName = Strings.Trim(Conversions.ToString(WD.Value));
                                else
                                {
                                    Temp.lldpRemSysName = "";
                                }
                            }

                        }
                        else if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.10."))
                        {
                            // lldpRemSysdesc
                            long ID = Conversions.ToLong(arr[arr.Length - 1]);
                            long Port = Conversions.ToLong(arr[arr.Length - 2]);
                            SNMP_lldpRemTable Temp = LLDP_LIST.Find(row => row.lldpRemIndex == ID & row.lldpRemLocalPortNum == Port);
                            if (!Information.IsNothing(Temp))
                            {
                                if (!string.IsNullOrEmpty(Conversions.ToString(WD.Value)))
                                    Temp.lldpRemSysdesc = Strings.Trim(Conversions.ToString(WD.Value));
                                else
                                {
                                    Temp.lldpRemSysdesc = "";
                                }
                            }

                        }
                        else if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.11."))
                        {
                            // lldpRemSysCapSupported
                            long ID = Conversions.ToLong(arr[arr.Length - 1]);
                            long Port = Conversions.ToLong(arr[arr.Length - 2]);
                            SNMP_lldpRemTable Temp = LLDP_LIST.Find(row => row.lldpRemIndex == ID & row.lldpRemLocalPortNum == Port);
                            if (!Information.IsNothing(Temp))
                            {
                                if (!string.IsNullOrEmpty(Conversions.ToString(WD.Value)))
                                {
                                }
                                else
                                {
                                }
                            }
                        }
                        else if (WD.OID.StartsWith("1.0.8802.1.1.2.1.4.1.1.12."))
                        {
                            // lldpRemSysCapEnabled
                            long ID = Conversions.ToLong(arr[arr.Length - 1]);
                            long Port = Conversions.ToLong(arr[arr.Length - 2]);
                            SNMP_lldpRemTable Temp = LLDP_LIST.Find(row => row.lldpRemIndex == ID & row.lldpRemLocalPortNum == Port);
                            if (!Information.IsNothing(Temp))
                            {
                                if (!string.IsNullOrEmpty(Conversions.ToString(WD.Value)))
                                {
                                }
                            }
                        }
                    }
                }
                // The list is returned only if every row was processed without an exception.
                return LLDP_LIST;
            }

            catch (Exception ex)
            {
                // Any exception, including a null WalkData or a non-numeric OID component,
                // discards all partial results. Callers must therefore check for null rather than
                // for an empty list.
                return null;
            }
        }

        /// <summary>
        /// Fills an SNMP_SystemInfo from the system group scalars (instance .0 under
        /// 1.3.6.1.2.1.1). A leading dot on an OID is stripped first, and this rewrites WD.OID on
        /// the caller's objects. If the same scalar appears more than once, the last one wins. A
        /// null list returns null; an empty list returns an SNMP_SystemInfo with no fields set.
        /// </summary>
        public SNMP_SystemInfo WalkToSystemInformation(List<SNMP_Walk_Data> WalkData)
        {
            try
            {
                SNMP_SystemInfo Rtrn = new SNMP_SystemInfo();
                if (!Information.IsNothing(WalkData))
                {
                    foreach (SNMP_Walk_Data WD in WalkData)
                    {
                        // Strings.Right keeps all but the first character. For example,
                        // ".1.3.6.1.2.1.1.5.0" (length 18) keeps 17 characters and becomes
                        // "1.3.6.1.2.1.1.5.0", which then matches the SysName prefix.
                        if (WD.OID.StartsWith("."))
                            WD.OID = Strings.Right(WD.OID, WD.OID.Length - 1);
                        string[] arr = Strings.Split(WD.OID, ".");
                        // The prefixes are compared with StartsWith, not equality, so an OID that
                        // extends a listed prefix is also assigned to that field.
                        if (WD.OID.StartsWith("1.3.6.1.2.1.1.1.0"))
                            Rtrn.SysDescription = Conversions.ToString(WD.Value);
                        else if (WD.OID.StartsWith("1.3.6.1.2.1.1.2.0"))
                            Rtrn.SysObjectID = Conversions.ToString(WD.Value);
                        else if (WD.OID.StartsWith("1.3.6.1.2.1.1.3.0"))
                            Rtrn.SysUptime = Conversions.ToString(WD.Value);
                        else if (WD.OID.StartsWith("1.3.6.1.2.1.1.4.0"))
                            Rtrn.SysContact = Conversions.ToString(WD.Value);
                        else if (WD.OID.StartsWith("1.3.6.1.2.1.1.5.0"))
                            Rtrn.SysName = Conversions.ToString(WD.Value);
                        else if (WD.OID.StartsWith("1.3.6.1.2.1.1.6.0"))
                            Rtrn.SysLocation = Conversions.ToString(WD.Value);
                        else if (WD.OID.StartsWith("1.3.6.1.2.1.1.7.0"))
                            Rtrn.SysServices = Conversions.ToInteger(WD.Value);
                    }
                    return Rtrn;
                }

                return null;
            }
            catch (Exception ex)
            {
                return null;
            }
        }

        /// <summary>
        /// Walks the entPhysicalTable subtree of the device at ip and parses it with
        /// WalkToCiscoEntityTable. Reading, timeout and port come from Cred, and its Port is passed
        /// through without the default that SNMP_HW_Discover_Cisco_PSU applies.
        /// </summary>
        public List<SNMP_CiscoEntityPhysical> getCiscoEntityTable(string ip, PelbeVel.DeviceCredential Cred)
        {
            List<PelbeVel.SNMP_Walk_Data> SNMP_Collections = new List<PelbeVel.SNMP_Walk_Data>();
            try
            {
                // A missing credential returns null straight away, without raising
                // ReturnErrorEvent.
                if (Cred == null)
                {
                    return null;
                }

                // A zero timeout is replaced with 3000 and written back into the credential
                // object, so the caller later sees the changed value.
                if (Cred.Timeout == 0)
                    Cred.Timeout = 3000;
                SNMP_Collections = WalkSubTree2(ip, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.2.1.47.1.1.1",Cred.Timeout, Cred.Port);
                return WalkToCiscoEntityTable(SNMP_Collections);
            }
            catch (Exception ex)
            {
                // Errors are reported only when a handler is attached to ReturnErrorEvent. The
                // method name goes first and the message, prefixed with "Error :", goes second.
                // Either way the method returns null.
                if (ReturnErrorEvent != null)
                    ReturnErrorEvent("getCiscoEntityTable", "Error :" + ex.Message.ToString());
                return null;
            }
            finally
            {
                // Clearing this local does not affect the list already returned by
                // WalkToCiscoEntityTable.
                SNMP_Collections = null;
            }

        }

        /// <summary>
        /// Turns an entPhysicalTable walk into SNMP_CiscoEntityPhysical rows keyed by the last OID
        /// component. For example, "1.3.6.1.2.1.47.1.1.1.1.7.1001" sets entPhysicalName on the row
        /// whose Index is 1001. Leading dots are stripped as in WalkToSystemInformation. A null
        /// collection returns null, and an empty one returns an empty list.
        /// </summary>
        public List<SNMP_CiscoEntityPhysical> WalkToCiscoEntityTable(List<SNMP_Walk_Data> WalkCollection)
        {
            checked
            {
                try
                {
                    List<SNMP_CiscoEntityPhysical> CiscoEntityList = new List<SNMP_CiscoEntityPhysical>();
                    if (!Information.IsNothing(WalkCollection))
                    {
                        foreach (PelbeVel.SNMP_Walk_Data WD in WalkCollection)
                        {
                            if (WD.OID.StartsWith("."))
                                WD.OID = Strings.Right(WD.OID, WD.OID.Length - 1);
                            string[] arr = Strings.Split(WD.OID, ".");
                            // The index is parsed before any prefix is checked, so any row whose
                            // last component is not an integer throws and ends in the null return
                            // at the end.
                            int Index = Conversions.ToInteger(arr[arr.Length - 1]);
                            // Column 1 creates a row and stores the value as entPhysicalIndex,
                            // alongside the Index taken from the OID.
                            if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.1."))
                            {
                                SNMP_CiscoEntityPhysical temp = new SNMP_CiscoEntityPhysical();
                                temp.Index = Index;
                                temp.entPhysicalIndex = Conversions.ToInteger(WD.Value);
                                CiscoEntityList.Add(temp);
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.2."))
                            {
                                SNMP_CiscoEntityPhysical temp = new SNMP_CiscoEntityPhysical();
                                temp.Index = Index;
                                temp.entPhysicalDescr = WD.Value.ToString();
                                CiscoEntityList.Add(temp);
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.3."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                // Find returns null when columns 1 and 2 produced no row for this
                                // index. Reading a field on that null then throws
                                // NullReferenceException. This applies to every lookup branch
                                // below and ends in the null return at the end.
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalVendorType = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.4."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalContainedIn = Conversions.ToInteger(WD.Value);
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.5."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                // The class value goes through ToString before the integer
                                // conversion, unlike the other numeric columns, which convert
                                // WD.Value directly.
                                Temp.entPhysicalClass = Conversions.ToInteger(WD.Value.ToString());
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.6."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalParentRelPos = Conversions.ToInteger(WD.Value);
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.7."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalName = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.8."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalHardwareRev = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.9."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalFirmwareRev = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.10."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalSoftwareRev = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.11."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalSerialNum = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.12."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalMfgName = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.13."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalModelName = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.14."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalAlias = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.15."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                Temp.entPhysicalAssetID = WD.Value.ToString();
                            }
                            else if (WD.OID.StartsWith("1.3.6.1.2.1.47.1.1.1.1.16."))
                            {
                                long ID = Conversions.ToLong(arr[arr.Length - 1]);
                                SNMP_CiscoEntityPhysical Temp = CiscoEntityList.Find(row => row.Index == ID);
                                // entPhysicalFRU is kept as an integer, as the agent sent it,
                                // rather than as a boolean.
                                Temp.entPhysicalFRU = Conversions.ToInteger(WD.Value);
                            }
                        }

                        // The list is returned only when no exception was thrown. A partly filled
                        // list is never returned.
                        return CiscoEntityList;
                    }

                    return null;
                }

                catch (Exception ex)
                {
                }
            }

            // Reached only through the empty catch, so any parsing failure reaches the caller as
            // null with no error event.
            return null;
        }

        /// <summary>
        /// Walks the subtree rooted at 1.3.6.1.4.1.9.9.13.1.5 on IPAddress and passes the rows to
        /// WalkTo_HW_Cisco_PSU. There is no null check on Cred, so a null credential throws inside
        /// the try, and the caller gets null with no error event.
        /// </summary>
        public List<Asset_HW_PowerSupply> SNMP_HW_Discover_Cisco_PSU(string IPAddress, PelbeVel.DeviceCredential Cred)
        {
            List<PelbeVel.SNMP_Walk_Data> SNMP_Collections = null;
            try
            {
                // Defaults are written back into the credential object: a zero timeout becomes
                // 10000 and a port of zero or less becomes 161.
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                if (Cred.Port <= 0)
                    Cred.Port = 161;
                SNMP_Collections = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.9.9.13.1.5", Cred.Timeout, Cred.Port);
                // When WalkSubTree2 yields null, control leaves the try and reaches the final null
                // return.
                if (!Information.IsNothing(SNMP_Collections))
                {
                    return WalkTo_HW_Cisco_PSU(SNMP_Collections);
                }
            }
            catch (Exception ex)
            {
                // Any exception from the walk or the parser ends here with null, and the error is
                // not reported.
                return null;
            }
            finally
            {
                SNMP_Collections = null;
            }

            // Reached when the walk returned null, so there was nothing to parse.
            return null;
        }
    }
}
