/*
 * Reads memory figures and hardware inventory from network devices over SNMP. For memory, one
 * method fetches three fixed scalar OIDs in a single request and packs total, used and free into
 * an SNMP_Data result. Three smaller methods each read one of those OIDs and return its raw
 * integer. For hardware, each component has a discover method that walks one table subtree with
 * WalkSubTree2 and passes the rows to a matching WalkTo_ parser. That parser creates one object
 * per index row, then fills in its properties from the other columns by matching the last arc of
 * each row's OID. Failures come back as a false Status, a zero, or a null list, and are not
 * rethrown to the caller.
 */
using System;
using System.Collections;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using PelbeVel.Extensions;
using PelbeVel;
using System.Collections.Generic;

namespace NSSnmpInfo
{

    public partial class SNMP_Info
    {

        /// <summary>
        /// Builds a memory summary from one multi-OID request. On success it returns Status true
        /// with Value holding an ArrayList of three longs in this order: total, used and free. On
        /// failure it returns Status false and puts the reason in StatusText.
        /// </summary>
        public PelbeVel.SNMP_Data getSNMPKemp_Memory(string IPAddress, DeviceCredential Cred)
        {
            PelbeVel.SNMP_Data retClass = default(PelbeVel.SNMP_Data);
            ArrayList ToGet = new ArrayList();
            // Total and free start at 0, so if a row is missing from the reply, that figure is
            // reported as 0.
            long MemTotal = 0;
            long MemUsed;
            long MemFree = 0;
            retClass = new PelbeVel.SNMP_Data();

            ArrayList retData = new ArrayList();

            try
            {
                // A zero timeout means none was given, so 5000 is used in its place. The same
                // value is written back onto Cred before the request is sent.
                if (Cred.Timeout == 0)
                    Cred.Timeout = 5000;

                // Each SNMP_Data_Value carries only its OID here. The request fills the answers
                // into the returned walk rows, not into these objects.
                PelbeVel.SNMP_Data_Value MEM_Total = new PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.2021.4.5.0");
                PelbeVel.SNMP_Data_Value MEM_Used = new PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.2021.4.6.0");
                PelbeVel.SNMP_Data_Value MEM_free = new PelbeVel.SNMP_Data_Value("1.3.6.1.4.1.2021.4.11.0");

                ToGet.Add(MEM_Total);
                ToGet.Add(MEM_Used);
                ToGet.Add(MEM_free);

                // Sends all three OIDs in one request and gets back one walk row per answer.
                // Unlike the discover methods below, this call passes a fixed 161 in place of
                // Cred.Port, and a fixed 3.
                List<PelbeVel.SNMP_Walk_Data> MemInfo = SNMPGetArrayToWalkData(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, ToGet, Cred.Timeout, 3, 161);


                // A null reply is the only case treated as a failure. An empty list still reaches
                // the success branch and reports three zeros.
                if (!Information.IsNothing(MemInfo))
                {
                    foreach (PelbeVel.SNMP_Walk_Data Walked in MemInfo)
                    {
                        // Rows are matched by their exact OID text. A null OID becomes an empty
                        // string and matches no case. An OID written with a leading dot also
                        // matches nothing, so that figure stays at its initial value.
                        switch (Walked.OID ?? "")
                        {
                            case "1.3.6.1.4.1.2021.4.5.0":
                                {
                                    // The value is converted through its string form to an int and
                                    // then widened, so the reading must fit in an int before the
                                    // 1024 scaling. For example, a reading of 8000 becomes
                                    // 8192000.
                                    MemTotal = Conversions.ToInteger(Walked.Value.ToString());
                                    MemTotal = MemTotal * 1024L;
                                    break;
                                }

                            case "1.3.6.1.4.1.2021.4.6.0":
                                {
                                    MemUsed = Conversions.ToInteger(Walked.Value.ToString());
                                    MemUsed = MemUsed * 1024L;
                                    break;
                                }

                            case "1.3.6.1.4.1.2021.4.11.0":
                                {
                                    // Free is scaled by 1024 in the same way as total, so the two
                                    // stay comparable when the used figure is derived from them
                                    // below.
                                    MemFree = Conversions.ToInteger(Walked.Value.ToString());
                                    MemFree = MemFree * 1024L;
                                    break;
                                }
                        }
                    }

                    // The three entries are added in a fixed order (total, used, free), and
                    // consumers read them by position.
                    retData.Add(MemTotal);
                    // The used entry is computed as total minus free. For example, total 8000 and
                    // free 3000 give 8192000 minus 3072000, which is 5120000.
                    retData.Add(MemTotal - MemFree);
                    retData.Add(MemFree);

                    // MEMORYMONITOR is a fixed tag placed in OID, in the slot where other results
                    // hold a real OID.
                    retClass.OID = "MEMORYMONITOR";
                    retClass.Value = retData;
                    retClass.StatusText = "OK";
                    retClass.Status = true;

                    return retClass;
                }
                else
                {
                    // A fresh SNMP_Data is returned here with Status false and the reason in
                    // StatusText, so callers check Status before reading Value.
                    retClass = new PelbeVel.SNMP_Data();
                    retClass.Status = false;
                    retClass.StatusText = "Failed to get Kemp Memory Usage : No SNMP Retrieved";
                    return retClass;
                }


            }
            catch (Exception ex)
            {
                // Any exception in conversion or in the request ends up here. The result object
                // created at the start is returned with Status false and the exception message
                // appended to the text.
                retClass.Status = false;
                retClass.StatusText = "Failed to get Kemp Memory : " + ex.Message.ToString();
                return retClass;
            }
        }

        /// <summary>
        /// Reads the total-memory OID as a single value and returns it unscaled, with no 1024
        /// multiplier. The method returns 0 when the reply is not numeric or when an error occurs,
        /// so a genuine zero cannot be told apart from a failure.
        /// </summary>
        public int getSNMPKempMemTotal(string IPAddress, string readcommunity, int version, int Timeout = 5000)
        {
            int retVal = default;
            try
            {
                // SNMPGet returns the value as text, and the IsNumeric check below guards the
                // conversion.
                string result = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.5.0", Timeout);
                // A non-numeric reply skips the conversion and falls through, so the method
                // returns the default 0 with no error raised.
                if (Versioned.IsNumeric(result))
                {
                    retVal = Conversions.ToInteger(result);
                    return retVal;
                }
            }
            catch (Exception Exception)
            {
                // The event delegate is copied into a local before the null check. This keeps a
                // handler that unsubscribes between the check and the call from causing a null
                // invocation.
                ReturnErrorEventHandler ReturnErrorEventHandler = ReturnErrorEvent;
                if (ReturnErrorEventHandler != null)
                    ReturnErrorEventHandler(("Error in getSNMPKempMemTotal - Generel " + IPAddress), Exception.Message);
            }

            // This point is reached only after a non-numeric reply or a caught exception, and in
            // both cases retVal is still 0.
            return retVal;
        }

        /// <summary>
        /// Same flow as the total reader but for the used-memory OID: unscaled, and 0 on
        /// non-numeric input or on error.
        /// </summary>
        public int getSNMPKempMemUsed(string IPAddress, string readcommunity, int version, int Timeout = 5000)
        {
            int retVal = default;
            try
            {
                string result = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.6.0", Timeout);
                if (Versioned.IsNumeric(result))
                {
                    retVal = Conversions.ToInteger(result);
                    return retVal;
                }
            }
            catch (Exception Exception)
            {
                ReturnErrorEventHandler ReturnErrorEventHandler = ReturnErrorEvent;
                if (ReturnErrorEventHandler != null)
                    ReturnErrorEventHandler(("Error in getSNMPKempMemTotal - Generel " + IPAddress), Exception.Message);
            }

            return retVal;
        }

        /// <summary>
        /// Same flow as the total reader but for the free-memory OID: unscaled, and 0 on
        /// non-numeric input or on error.
        /// </summary>
        public int getSNMPKempMemFree(string IPAddress, string readcommunity, int version, int Timeout = 5000)
        {
            int retVal = default;
            try
            {
                string result = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.11.0", Timeout);
                if (Versioned.IsNumeric(result))
                {
                    retVal = Conversions.ToInteger(result);
                    return retVal;
                }
            }
            catch (Exception Exception)
            {
                ReturnErrorEventHandler ReturnErrorEventHandler = ReturnErrorEvent;
                if (ReturnErrorEventHandler != null)
                    ReturnErrorEventHandler(("Error in getSNMPKempMemTotal - Generel " + IPAddress), Exception.Message);
            }

            return retVal;
        }



        /// <summary>
        /// Walks the processor table and converts it into Asset_HW_Processor entries. It returns
        /// null when the walk yields nothing or throws, and otherwise returns whatever the parser
        /// returns.
        /// </summary>
        public List<PelbeVel.Asset_HW_Processor> SNMP_HW_Discover_Lenovo_IMM_CPU(string IPAddress, PelbeVel.DeviceCredential Cred)
        {
            System.Collections.Generic.List<PelbeVel.Asset_HW_Processor> retClass = default(System.Collections.Generic.List<PelbeVel.Asset_HW_Processor>);
            System.Collections.Generic.List<PelbeVel.SNMP_Walk_Data> ReturnWalk;

            try
            {
                // The default timeout here is 10000, double the value used by the memory request,
                // and it is stored back onto Cred.
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // The walk uses the port from Cred, unlike the memory request, which passes a
                // fixed 161.
                ReturnWalk = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.5.20.1", Cred.Timeout, Cred.Port);
                if (!Information.IsNothing(ReturnWalk))
                {
                    retClass = WalkTo_HW_Lenovo_IMM_CPU(ReturnWalk);
                    return retClass;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                retClass = null;
            }
            finally
            {
                ReturnWalk = null;
            }

            return retClass;
        }



        /// <summary>
        /// Turns walked table rows into processor objects in two stages. Rows under column 1 create
        /// one entry each, using the row value as Index. Rows under the other columns find that
        /// entry by the OID's last arc and set one property on it.
        /// </summary>
        public List<PelbeVel.Asset_HW_Processor> WalkTo_HW_Lenovo_IMM_CPU(List<PelbeVel.SNMP_Walk_Data> WalkData)
        {
            // This stays null unless the try block completes, so any exception while parsing makes
            // the method return null and not a partial list.
            System.Collections.Generic.List<PelbeVel.Asset_HW_Processor> retVal = default(System.Collections.Generic.List<PelbeVel.Asset_HW_Processor>);

            System.Collections.Generic.List<PelbeVel.Asset_HW_Processor> retHW = new System.Collections.Generic.List<PelbeVel.Asset_HW_Processor>();
            try
            {
                // A null input takes the else branch and returns an empty list, not null.
                if (!Information.IsNothing(WalkData))
                {
                    foreach (PelbeVel.SNMP_Walk_Data _Walk in WalkData)
                    {
                        long IndexCPU;

                        {
                            // A leading dot is stripped so the prefix checks below, which have no
                            // leading dot, can match. This changes the OID on the caller's row
                            // object itself. For example, ".1.3.6.1.x" becomes "1.3.6.1.x".
                            if (_Walk.OID.StartsWith("."))
                                _Walk.OID = Strings.Right(_Walk.OID, _Walk.OID.Length - 1);
                            // The split is done for every row. Only the last element is used, and
                            // it serves as the row index for the property columns.
                            string[] Elements = Strings.Split(_Walk.OID, ".");

                            // The trailing dot in each prefix keeps column 1 from also matching
                            // column 11. For example, an OID ending in ".20.1.11.4" does not start
                            // with the ".20.1.1." prefix, so it goes to the status branch.
                            if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.1."))
                            {
                                PelbeVel.Asset_HW_Processor tmpProc = new PelbeVel.Asset_HW_Processor();
                                tmpProc.Index = Conversions.ToInteger(_Walk.Value);
                                retHW.Add(tmpProc);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.2."))
                            {
                                // The index is the final arc of the OID. For example,
                                // "...20.1.2.3" gives 3, which then selects the entry whose Index
                                // was set to 3 from its column 1 row.
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                // Find needs the column 1 row for this index to have been
                                // processed earlier. This relies on the walk returning column 1
                                // before the higher columns, and on each index value equalling its
                                // row suffix.
                                PelbeVel.Asset_HW_Processor tmpProc = retHW.Find(W => W.Index == IndexCPU);
                                tmpProc.Name = _Walk.Value.ToString();
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.3."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Processor tmpProc = retHW.Find(W => W.Index == IndexCPU);
                                // ClockSpeed is converted straight from the raw value object. A
                                // non-numeric value throws, which makes the whole method return
                                // null.
                                tmpProc.ClockSpeed = Conversions.ToInteger(_Walk.Value);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.7."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Processor tmpProc = retHW.Find(W => W.Index == IndexCPU);
                                tmpProc.Cores = Conversions.ToInteger(_Walk.Value);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.20.1.11."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Processor tmpProc = retHW.Find(W => W.Index == IndexCPU);
                                tmpProc.StatusString = _Walk.Value.ToString();
                            }
                        }
                    }

                    // Both branches return the list being built, so the only null result comes
                    // from an exception.
                    retVal = retHW;
                }
                else
                {
                    retVal = retHW;
                }
            }
            catch (Exception ex)
            {
            }

            return retVal;
        }



        /// <summary>
        /// Walks the memory-module table and parses it with the memory parser. It follows the same
        /// null-on-empty and null-on-error rules as the processor discover method.
        /// </summary>
        public List<PelbeVel.Asset_HW_Memory> SNMP_HW_Discover_Lenovo_IMM_Memory(string IPAddress, PelbeVel.DeviceCredential Cred)
        {
            System.Collections.Generic.List<PelbeVel.Asset_HW_Memory> retClass = default(System.Collections.Generic.List<PelbeVel.Asset_HW_Memory>);
            System.Collections.Generic.List<PelbeVel.SNMP_Walk_Data> ReturnWalk;

            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                ReturnWalk = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.5.21.1", Cred.Timeout, Cred.Port);
                if (!Information.IsNothing(ReturnWalk))
                {
                    retClass = WalkTo_HW_Lenovo_IMM_Memory(ReturnWalk);
                    return retClass;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                retClass = null;
            }
            finally
            {
                ReturnWalk = null;
            }

            return retClass;
        }



        /// <summary>
        /// Builds memory-module objects using the same two-stage scheme as the processor parser.
        /// Column 1 rows create entries keyed by their value. The other columns fill in Name, Size,
        /// Speed, part number, serial number and status for the entry whose Index equals the OID's
        /// last arc.
        /// </summary>
        public List<PelbeVel.Asset_HW_Memory> WalkTo_HW_Lenovo_IMM_Memory(List<PelbeVel.SNMP_Walk_Data> WalkData)
        {
            System.Collections.Generic.List<PelbeVel.Asset_HW_Memory> retVal = default(System.Collections.Generic.List<PelbeVel.Asset_HW_Memory>);

            System.Collections.Generic.List<PelbeVel.Asset_HW_Memory> retHW = new System.Collections.Generic.List<PelbeVel.Asset_HW_Memory>();
            try
            {
                if (!Information.IsNothing(WalkData))
                {
                    foreach (PelbeVel.SNMP_Walk_Data _Walk in WalkData)
                    {
                        // The name IndexCPU is reused from the processor parser, but here it holds
                        // the memory row index.
                        long IndexCPU;

                        {
                            if (_Walk.OID.StartsWith("."))
                                _Walk.OID = Strings.Right(_Walk.OID, _Walk.OID.Length - 1);
                            string[] Elements = Strings.Split(_Walk.OID, ".");

                            // Column 1 must come first in the walk order, because every branch
                            // after this one looks up an entry created here.
                            if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.1."))
                            {
                                PelbeVel.Asset_HW_Memory tmpObj = new PelbeVel.Asset_HW_Memory();
                                tmpObj.Index = Conversions.ToInteger(_Walk.Value);
                                retHW.Add(tmpObj);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.2."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Memory tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.Name = _Walk.Value.ToString();
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.7."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Memory tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                // Size is converted to a long, while Speed below is converted to
                                // an int. A Size reading outside the long range, or a non-numeric
                                // one, throws and makes the method return null.
                                tmpObj.Size = Conversions.ToLong(_Walk.Value);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.9."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Memory tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.Speed = Conversions.ToInteger(_Walk.Value);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.3."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Memory tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.Partnumber = _Walk.Value.ToString();
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.4."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Memory tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.SerialNumber = _Walk.Value.ToString();
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.5.21.1.8."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Memory tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.StatusString = _Walk.Value.ToString();
                            }
                        }
                    }

                    // The same list is returned whether or not input was given. A null WalkData
                    // produces an empty list.
                    retVal = retHW;
                }
                else
                {
                    retVal = retHW;
                }
            }
            catch (Exception ex)
            {
            }

            return retVal;
        }


        /// <summary>
        /// Walks the power-supply table and parses it. This returns null when the walk is null or
        /// any step throws.
        /// </summary>
        public List<PelbeVel.Asset_HW_PowerSupply> SNMP_HW_Discover_Lenovo_IMM_PSU(string IPAddress, DeviceCredential Cred)
        {
            System.Collections.Generic.List<PelbeVel.Asset_HW_PowerSupply> retClass = null;
            System.Collections.Generic.List<PelbeVel.SNMP_Walk_Data> ReturnWalk;

            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // The subtree root passed here is also the prefix for every column checked by the
                // PSU parser. The two must change together.
                ReturnWalk = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.11.2.1", Cred.Timeout, Cred.Port);
                if (!Information.IsNothing(ReturnWalk))
                {
                    retClass = WalkTo_HW_Lenovo_IMM_PSU(ReturnWalk);
                    return retClass;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                retClass = null;
            }
            finally
            {
                ReturnWalk = null;
            }

            return retClass;
        }


        /// <summary>
        /// Builds power-supply objects. Column 1 rows create entries keyed by their value. Columns
        /// 2, 3, 5 and 6 then set Name, part number, serial number and status on the entry whose
        /// Index equals the OID's last arc. Rows from any other column are ignored.
        /// </summary>
        public List<PelbeVel.Asset_HW_PowerSupply> WalkTo_HW_Lenovo_IMM_PSU(List<PelbeVel.SNMP_Walk_Data> WalkData)
        {
            System.Collections.Generic.List<PelbeVel.Asset_HW_PowerSupply> retVal = default(System.Collections.Generic.List<PelbeVel.Asset_HW_PowerSupply>);

            System.Collections.Generic.List<PelbeVel.Asset_HW_PowerSupply> retHW = new System.Collections.Generic.List<PelbeVel.Asset_HW_PowerSupply>();
            try
            {
                if (!Information.IsNothing(WalkData))
                {
                    foreach (PelbeVel.SNMP_Walk_Data _Walk in WalkData)
                    {
                        long IndexCPU;

                        {
                            if (_Walk.OID.StartsWith("."))
                                _Walk.OID = Strings.Right(_Walk.OID, _Walk.OID.Length - 1);
                            string[] Elements = Strings.Split(_Walk.OID, ".");

                            // As in the other parsers, an index row must come before that index's
                            // property rows. Otherwise Find returns nothing, the exception is
                            // swallowed, and the method returns null.
                            if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.1."))
                            {
                                PelbeVel.Asset_HW_PowerSupply tmpObj = new PelbeVel.Asset_HW_PowerSupply();
                                tmpObj.Index = Conversions.ToInteger(_Walk.Value);
                                retHW.Add(tmpObj);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.2."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_PowerSupply tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.Name = _Walk.Value.ToString();
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.3."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_PowerSupply tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.Partnumber = _Walk.Value.ToString();
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.5."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_PowerSupply tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.SerialNumber = _Walk.Value.ToString();
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.11.2.1.6."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_PowerSupply tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.StatusString = _Walk.Value.ToString();
                            }


                        }
                    }

                    retVal = retHW;
                }
                else
                {
                    retVal = retHW;
                }
            }
            catch (Exception ex)
            {
            }

            // The result is null only when an exception was caught. Otherwise it is the built
            // list, which may be empty.
            return retVal;
        }



        /// <summary>
        /// Walks the temperature-sensor table and parses it into Asset_HW_Temp entries. It returns
        /// null when the walk is null or anything throws.
        /// </summary>
        public List<PelbeVel.Asset_HW_Temp> SNMP_HW_Discover_Lenovo_IMM_Temp(string IPAddress, DeviceCredential Cred)
        {
            System.Collections.Generic.List<PelbeVel.Asset_HW_Temp> retClass = null;
            System.Collections.Generic.List<PelbeVel.SNMP_Walk_Data> ReturnWalk;

            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                ReturnWalk = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.1.2.1", Cred.Timeout, Cred.Port);
                if (!Information.IsNothing(ReturnWalk))
                {
                    retClass = WalkTo_HW_Lenovo_IMM_Temp(ReturnWalk);
                    return retClass;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                retClass = null;
            }
            finally
            {
                ReturnWalk = null;
            }

            return retClass;
        }


        /// <summary>
        /// Builds temperature-sensor objects. Column 1 rows create entries keyed by their value.
        /// Columns 2, 3 and 11 then set Name, the integer Value and the status string on the entry
        /// whose Index equals the OID's last arc.
        /// </summary>
        public List<PelbeVel.Asset_HW_Temp> WalkTo_HW_Lenovo_IMM_Temp(List<PelbeVel.SNMP_Walk_Data> WalkData)
        {
            System.Collections.Generic.List<PelbeVel.Asset_HW_Temp> retVal = default(System.Collections.Generic.List<PelbeVel.Asset_HW_Temp>);

            System.Collections.Generic.List<PelbeVel.Asset_HW_Temp> retHW = new System.Collections.Generic.List<PelbeVel.Asset_HW_Temp>();
            try
            {
                if (!Information.IsNothing(WalkData))
                {
                    foreach (PelbeVel.SNMP_Walk_Data _Walk in WalkData)
                    {
                        long IndexCPU;

                        {
                            // Removing the leading dot here also rewrites the OID on the caller's
                            // walk row. A later pass over the same list then sees OIDs without the
                            // dot.
                            if (_Walk.OID.StartsWith("."))
                                _Walk.OID = Strings.Right(_Walk.OID, _Walk.OID.Length - 1);
                            string[] Elements = Strings.Split(_Walk.OID, ".");

                            if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.1.2.1.1."))
                            {
                                PelbeVel.Asset_HW_Temp tmpObj = new PelbeVel.Asset_HW_Temp();
                                tmpObj.Index = Conversions.ToInteger(_Walk.Value);
                                retHW.Add(tmpObj);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.1.2.1.2."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Temp tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.Name = _Walk.Value.ToString();
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.1.2.1.3."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Temp tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                // The reading is converted to an int with no scaling, so Value
                                // holds exactly what the row carries. For example, a row value of
                                // 42 is stored as 42.
                                tmpObj.Value = Conversions.ToInteger(_Walk.Value);
                            }
                            else if (_Walk.OID.StartsWith("1.3.6.1.4.1.19046.11.1.1.1.2.1.11."))
                            {
                                IndexCPU = Conversions.ToLong(Elements[Elements.Length - 1]);
                                PelbeVel.Asset_HW_Temp tmpObj = retHW.Find(W => W.Index == IndexCPU);
                                tmpObj.StatusString = _Walk.Value.ToString();
                            }
                        }
                    }

                    // This is the successful path. The list is returned even if no row matched any
                    // column prefix.
                    retVal = retHW;
                }
                else
                {
                    retVal = retHW;
                }
            }
            catch (Exception ex)
            {
            }

            return retVal;
        }



        /// <summary>
        /// Walks the disk subtree and hands the rows to the disk parser. It returns null when the
        /// walk is null or throws, and otherwise returns the parser's result unchanged.
        /// </summary>
        public List<PelbeVel.Asset_HW_PhysicalDisk> SNMP_HW_Discover_Lenovo_IMM_Disk(string IPAddress, PelbeVel.DeviceCredential Cred)
        {
            List<PelbeVel.Asset_HW_PhysicalDisk> retClass = default(List<PelbeVel.Asset_HW_PhysicalDisk>);
            List<PelbeVel.SNMP_Walk_Data> ReturnWalk;

            try
            {
                if (Cred.Timeout == 0)
                    Cred.Timeout = 10000;
                // This root is one level shorter than the table roots used by the other discover
                // methods. The walk therefore covers everything under that node, and the parser
                // receives all of those rows.
                ReturnWalk = WalkSubTree2(IPAddress, Cred.CommunityRead, Cred.ProtocolVersion, "1.3.6.1.4.1.19046.11.1.1.12.2", Cred.Timeout, Cred.Port);
                if (!Information.IsNothing(ReturnWalk))
                {
                    // The disk parser receives the raw rows, with any leading dots still present,
                    // just as the other parsers do.
                    retClass = WalkTo_HW_Lenovo_IMM_Disk(ReturnWalk);
                    return retClass;
                }
                else
                {
                    return null;
                }
            }
            catch (Exception ex)
            {
                retClass = null;
            }
            finally
            {
                ReturnWalk = null;
            }

            return retClass;
        }
    }

}
