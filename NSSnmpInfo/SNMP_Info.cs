/*
 * Reads single monitoring values (memory, CPU load and configuration change times) from network
 * devices and hosts over SNMP and returns each as a number, with 0 standing in for any read that
 * gave no usable answer. Most methods hand the query to SNMPGet, SNMPGetTimeticks or
 * getHostRessources_CPU_OIDS and accept the reply only if it reads as numeric. The QNAP and Cisco
 * "OIDS" methods instead build an SNMPv1 Get themselves through Org.Snmp.Snmp_pp, cast the first
 * reply binding to the type they expect and dispose the session. Before each query, those methods
 * write the static SnmpTarget.DefaultTimeout and DefaultRetries from _GlobalTimeout and
 * _GlobalRetries. Every failure is reported through ReturnErrorEvent with the method name and
 * address, and no method rethrows.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace NSSnmpInfo
{
    public partial class SNMP_Info
    {
        #region Cisco WLC

        /// <summary>
        /// Total system memory records the total system memory available to the platform. It is an indication of how much memory is installed on the platform. 
        /// </summary>
        public long getSNMPCiscoWLC_TotalMem(string IPAddress, string readcommunity, int version)
        {
            // returnValue starts at 0 and stays 0 when the reply is not numeric or the query
            // throws, so a 0 result covers a real zero, a non-numeric reply and a failed read
            // alike.
            long returnValue = default;
            try
            {
                // The OID ends in .0, the scalar instance, so one Get yields one value; the raw
                // reply is converted only after the numeric check below.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.14179.1.1.5.2.0", 5000);

                // A non-numeric reply, such as an error text, skips the conversion without raising
                // an error event and leaves 0.
                if (Versioned.IsNumeric(SNMPValue))
                {
                    // A numeric string beyond the long range would make this conversion throw,
                    // which the catch below reports before 0 is returned.
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                // The event carries a label with the method name and address plus the exception
                // message; the method then falls through and returns 0.
                ReturnErrorEvent?.Invoke("Error in getSNMPCiscoWLC_TotalMem - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        /// <summary>
        /// Free system memory records the amount of memory that is currently unused and available. 
        /// </summary>
        public long getSNMPCiscoWLC_FreeMem(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // Same pattern as the total-memory read, against the free-memory scalar; a caller
                // deriving used memory subtracts the two results itself, and a failed read of
                // either one comes back as 0.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.14179.1.1.5.3.0", 5000);

                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPCiscoWLC_FreeMem - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        #endregion

        #region Cisco

        /// <summary>
        /// Time in hundreds of a second that the device's running configuration was last changed.
        /// </summary>
        public long getSNMPCiscoRunningLastSaved(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // The timeticks result is turned into text before the numeric check, so only a
                // plain number string is kept; ticks are hundredths of a second, e.g. 360000 means
                // one hour.
                var SNMPValue = Conversions.ToString(SNMPGetTimeticks(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.43.1.1.2.0", 5000));

                if (Versioned.IsNumeric(SNMPValue))
                {
                    // The value is returned as raw ticks, with no conversion to seconds or to a
                    // date.
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPCiscoRunningLastSaved - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        /// <summary>
        /// The value of sysUpTime at the time the running configuration was last changed. 
        /// </summary>
        public long getSNMPCiscoRunningLastChanged(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // This stamp and the startup-config stamp are sysUpTime values, so they compare
                // only with each other or with the device's current uptime, not with wall-clock
                // time.
                var SNMPValue = Conversions.ToString(SNMPGetTimeticks(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.43.1.1.1.0", 5000));

                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPCiscoRunningLastChanged - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        /// <summary>
        /// The value of sysUpTime at the time the startup configuration was last changed. 
        /// </summary>
        public long getSNMPCiscoStartupLastChanged(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // Same timeticks path; a 0 result can mean a failed read as well as a stamp of
                // zero.
                var SNMPValue = Conversions.ToString(SNMPGetTimeticks(IPAddress, readcommunity, version, "1.3.6.1.4.1.9.9.43.1.1.3.0", 5000));

                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPCiscoStartupLastChanged - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }
        #endregion

        #region Linux

        /// <summary>
        /// Total size of real mem
        /// </summary>
        public long getSNMPLinux_TotalMem(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // The reply is multiplied by 1024 below, turning the agent's kilobyte count into
                // bytes, unlike the Cisco and HP reads, which return the raw value.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.5.0", 5000);

                if (Versioned.IsNumeric(SNMPValue))
                {
                    // The product is rounded, and the checked cast throws OverflowException if it
                    // leaves the long range, which the catch turns into 0; e.g. 8048576 becomes
                    // 8241741824.
                    returnValue = checked((long)Math.Round(Conversions.ToDouble(SNMPValue) * 1024d));
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPLinux_TotalMem - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }


        /// <summary>
        /// Free size of real mem
        /// </summary>
        public long getSNMPLinux_FreeMem(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // Same kilobyte source and scaling as the total-memory read, so the two results
                // can be compared directly.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.6.0", 5000);

                if (Versioned.IsNumeric(SNMPValue))
                {
                    // E.g. a reply of 512000 becomes 524288000 bytes.
                    returnValue = checked((long)Math.Round(Conversions.ToDouble(SNMPValue) * 1024d));
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPLinux_FreeMem - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }


        /// <summary>
        /// Total size of swap size
        /// </summary>
        public long getSNMPLinux_TotalSwap(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // Swap figures use the same kilobyte-to-byte scaling as the real-memory reads.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.3.0", 5000);

                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = checked((long)Math.Round(Conversions.ToDouble(SNMPValue) * 1024d));
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPLinux_TotalSwap - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }


        /// <summary>
        /// Free size of swap
        /// </summary>
        public long getSNMPLinux_FreeSwap(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.2021.4.4.0", 5000);

                // A host without swap reports 0 here, which looks the same as a failed read.
                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = checked((long)Math.Round(Conversions.ToDouble(SNMPValue) * 1024d));
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPLinux_FreeSwap - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }
        #endregion

        #region HP-ARUBA

        /// <summary>
        /// CPU in Percentage (used)
        /// </summary>
        public long getSNMPHpCPU(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // No scaling is applied: the agent's integer is returned as is.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.11.2.14.11.5.1.9.6.1.0", 5000);

                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPHpCPU - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }


        /// <summary>
        /// Total memory in bytes
        /// </summary>
        public long getSNMPHpMemTotal(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // The final .1 is the row index, so only that one row's total is read, with no
                // walk over other rows.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.5.1", 5000);

                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPHpMemTotal - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }


        /// <summary>
        /// Free memory in bytes
        /// </summary>
        public long getSNMPHpMemFree(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // Same row index as the total read, so free, used and total refer to the same
                // entry.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.6.1", 5000);

                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPHpMemFree - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }


        /// <summary>
        /// Used memory in bytes
        /// </summary>
        public long getSNMPHpMemUsed(string IPAddress, string readcommunity, int version)
        {
            long returnValue = default;
            try
            {
                // Returned unscaled, in the same unit as the total and free reads of this row.
                var SNMPValue = SNMPGet(IPAddress, readcommunity, version, "1.3.6.1.4.1.11.2.14.11.5.1.1.2.1.1.1.7.1", 5000);

                if (Versioned.IsNumeric(SNMPValue))
                {
                    returnValue = Conversions.ToLong(SNMPValue);
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPHpMemUsed - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }
        #endregion

        #region Windows

        /// <summary>
        /// CPU in Percentage (used) based on "Host Ressources MIB OID"
        /// </summary>
        public long getSNMPWindowsCPU1Min(string IPAddress, string readcommunity, string writecommunity, int version)
        {
            // sCpu first accumulates the sum of all walk values and is then reused to hold their
            // average.
            long sCpu = default;
            try
            {
                // The helper's result is either a collection or null; null leads straight to 0
                // with no error event.
                var SNMP_Walk_Data = getHostRessources_CPU_OIDS(IPAddress, readcommunity, version);
                if (!(SNMP_Walk_Data is null))
                {
                    // Operators.AddObject adds late-bound, so each Value may be a number or
                    // numeric text; a non-numeric value throws and the catch returns 0.
                    foreach (PelbeVel.SNMP_Walk_Data Snmp in SNMP_Walk_Data)
                        sCpu = Conversions.ToLong(Operators.AddObject(sCpu, Snmp.Value));
                    // Average over the entry count, rounded: values 10, 25 and 40 sum to 75 and
                    // give 25. An empty collection divides 0 by 0, giving NaN, and the checked
                    // cast then throws, so the catch returns 0.
                    sCpu = checked((long)Math.Round((double)sCpu / (double)SNMP_Walk_Data.Count));
                    // Return
                    return sCpu;
                }
                else
                {
                    return 0L;
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPWindowsCPU1Min - Generel " + IPAddress, ex.Message);
                // Unlike the methods above, this one returns from inside the catch rather than
                // falling through to a shared return.
                return 0L;
            }
        }
        #endregion

        #region QNAP OIDS

        /// <summary>
        /// Reads the CPU usage text from a fixed QNAP scalar and returns it as a whole number. The
        /// reply arrives as text ending in " %", which is trimmed, adapted to the current culture's
        /// decimal separator and converted.
        /// </summary>
        public int getSNMPQNAPCPUUsage(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            int returnValue = default;
            try
            {
                // These properties are static and so shared process-wide; each self-built query in
                // this class writes them again before its own request.
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout;
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries;
                // snmp is declared outside the inner try so that the inner catch can dispose a
                // session opened before the failure.
                Org.Snmp.Snmp_pp.Snmp snmp = null;
                try
                {

                    // Create the Manager target
                    snmp = new Org.Snmp.Snmp_pp.Snmp(false);
                    var AgentURL = new Org.Snmp.Snmp_pp.UdpAddress(IPAddress);
                    // SNMP version 1 is fixed here, whatever version the other methods use; the
                    // write community goes into the target, but only a Get is sent.
                    var version = Org.Snmp.Snmp_pp.SnmpVersion.VER1;

                    Org.Snmp.Snmp_pp.CTarget target = new Org.Snmp.Snmp_pp.CTarget(AgentURL, version, readcommunity, writecommunity);
                    Org.Snmp.Snmp_pp.Oid oid = new Org.Snmp.Snmp_pp.Oid("1.3.6.1.4.1.24681.1.2.1.0");

                    // Create the variable binding
                    Org.Snmp.Snmp_pp.Vb vb = new Org.Snmp.Snmp_pp.Vb(oid);

                    // Create PDU and add the variable binding
                    Org.Snmp.Snmp_pp.PduType pType = Org.Snmp.Snmp_pp.PduType.Get;
                    // The PDU is built straight from the oid as a Get request, and only the first
                    // binding of the reply is read below.
                    Org.Snmp.Snmp_pp.Pdu pdu = new Org.Snmp.Snmp_pp.Pdu(pType, oid);

                    // Make the SNMP Query
                    Org.Snmp.Snmp_pp.Pdu response = snmp.Invoke(pdu, target);
                    Org.Snmp.Snmp_pp.Vb responseVb = response.Vbs[0];
                    Org.Snmp.Snmp_pp.SnmpSyntax responseValue = responseVb.Value;
                    // The cast assumes an octet-string reply; a reply of any other type, or one
                    // with no binding, throws and reaches the inner catch, which returns 0.
                    Org.Snmp.Snmp_pp.OctetStr os = (Org.Snmp.Snmp_pp.OctetStr)responseValue;
                    string s_total = (string)os;
                    // Strips the unit suffix, e.g. "12.7 %" becomes "12.7".
                    s_total = s_total.Replace(" %", "");
                    // The decimal point is swapped for the current culture's decimal separator
                    // before conversion, so the culture-dependent parse reads it as a fraction.
                    s_total = s_total.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator); // Specific Inputation Sign 
                    // snmp is set to null right after disposal so that the inner catch does not
                    // dispose it a second time if the conversion below throws.
                    snmp.Dispose();
                    snmp = null;
                    pdu = null;
                    oid = null;
                    vb = null;
                    response = null;
                    responseVb = null;
                    responseValue = null;
                    // ToInteger parses the culture-adjusted text and rounds any fraction to a
                    // whole number, e.g. 12.7 gives 13; text that is still not numeric throws into
                    // the inner catch.
                    returnValue = Conversions.ToInteger(s_total);
                }
                catch (Exception ex)
                {
                    // The inner catch labels the error with an SNMP prefix, disposes any open
                    // session and returns 0 directly, so the outer catch sees only failures
                    // outside the query, such as setting the static defaults, or ones thrown while
                    // this catch runs.
                    ReturnErrorEvent?.Invoke("getSNMPQNAPCPUUsage - SNMP " + IPAddress, ex.Message);
                    if (!(snmp is null))
                    {
                        snmp.Dispose();
                        snmp = null;
                    }

                    return default;
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPQNAPCPUUsage - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        /// <summary>
        /// Reads the QNAP total-memory text, given in megabytes with a " MB" suffix, and returns it
        /// in bytes, using the same session handling as getSNMPQNAPCPUUsage.
        /// </summary>
        public long getSNMPQNAPMemTotal(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            long returnValue = default;
            try
            {
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout;
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries;
                Org.Snmp.Snmp_pp.Snmp snmp = null;
                try
                {
                    // Create the Manager target
                    snmp = new Org.Snmp.Snmp_pp.Snmp(false);
                    var AgentURL = new Org.Snmp.Snmp_pp.UdpAddress(IPAddress);
                    var version = Org.Snmp.Snmp_pp.SnmpVersion.VER1;

                    Org.Snmp.Snmp_pp.CTarget target = new Org.Snmp.Snmp_pp.CTarget(AgentURL, version, readcommunity, writecommunity);
                    Org.Snmp.Snmp_pp.Oid oid = new Org.Snmp.Snmp_pp.Oid("1.3.6.1.4.1.24681.1.2.2.0");

                    // Create the variable binding
                    Org.Snmp.Snmp_pp.Vb vb = new Org.Snmp.Snmp_pp.Vb(oid);

                    // Create PDU and add the variable binding
                    Org.Snmp.Snmp_pp.PduType pType = Org.Snmp.Snmp_pp.PduType.Get;
                    Org.Snmp.Snmp_pp.Pdu pdu = new Org.Snmp.Snmp_pp.Pdu(pType, oid);

                    // Make the SNMP Query
                    Org.Snmp.Snmp_pp.Pdu response = snmp.Invoke(pdu, target);
                    Org.Snmp.Snmp_pp.Vb responseVb = response.Vbs[0];
                    Org.Snmp.Snmp_pp.SnmpSyntax responseValue = responseVb.Value;
                    Org.Snmp.Snmp_pp.OctetStr os = (Org.Snmp.Snmp_pp.OctetStr)responseValue;
                    string s_total = os.ToString();
                    // Removes the unit, e.g. "3891 MB" becomes "3891"; a fractional figure keeps
                    // its decimal point until the next line adapts it to the current culture.
                    s_total = s_total.Replace(" MB", "");
                    s_total = s_total.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator); // Specific Inputation Sign 
                    // ToInteger first rounds the text to whole megabytes, then the first
                    // multiplication runs in checked int arithmetic and the second in double: 3891
                    // becomes 3984384 and then 4079992832. Any count above 2097151 overflows the
                    // int step and is reported as an error, with 0 returned.
                    double returnTEMP = checked(Conversions.ToInteger(s_total) * 1024) * 1024d;
                    snmp.Dispose();
                    snmp = null;
                    pdu = null;
                    oid = null;
                    vb = null;
                    response = null;
                    responseVb = null;
                    responseValue = null;
                    // returnTEMP is already a whole number well inside the long range, so the
                    // rounding and the checked cast leave it unchanged.
                    returnValue = checked((long)Math.Round(returnTEMP));
                }
                catch (Exception ex)
                {
                    // Same inner-catch handling as the CPU read: dispose if still open, report,
                    // return 0.
                    ReturnErrorEvent?.Invoke("getSNMPQNAPMemTotal - SNMP " + IPAddress, ex.Message);
                    if (!(snmp is null))
                    {
                        snmp.Dispose();
                        snmp = null;
                    }

                    return default;
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPQNAPMemTotal - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        /// <summary>
        /// Same megabyte-to-bytes path as getSNMPQNAPMemTotal, against the free-memory scalar, so
        /// the two results share a unit and can be subtracted directly.
        /// </summary>
        public long getSNMPQNAPMemFree(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            long returnValue = default;
            try
            {
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout;
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries;
                Org.Snmp.Snmp_pp.Snmp snmp = null;
                try
                {

                    // Create the Manager target
                    snmp = new Org.Snmp.Snmp_pp.Snmp(false);
                    var AgentURL = new Org.Snmp.Snmp_pp.UdpAddress(IPAddress);
                    var version = Org.Snmp.Snmp_pp.SnmpVersion.VER1;

                    Org.Snmp.Snmp_pp.CTarget target = new Org.Snmp.Snmp_pp.CTarget(AgentURL, version, readcommunity, writecommunity);
                    Org.Snmp.Snmp_pp.Oid oid = new Org.Snmp.Snmp_pp.Oid("1.3.6.1.4.1.24681.1.2.3.0");

                    // Create the variable binding
                    Org.Snmp.Snmp_pp.Vb vb = new Org.Snmp.Snmp_pp.Vb(oid);

                    // Create PDU and add the variable binding
                    Org.Snmp.Snmp_pp.PduType pType = Org.Snmp.Snmp_pp.PduType.Get;
                    Org.Snmp.Snmp_pp.Pdu pdu = new Org.Snmp.Snmp_pp.Pdu(pType, oid);

                    // Make the SNMP Query
                    Org.Snmp.Snmp_pp.Pdu response = snmp.Invoke(pdu, target);
                    Org.Snmp.Snmp_pp.Vb responseVb = response.Vbs[0];
                    Org.Snmp.Snmp_pp.SnmpSyntax responseValue = responseVb.Value;
                    Org.Snmp.Snmp_pp.OctetStr os = (Org.Snmp.Snmp_pp.OctetStr)responseValue;
                    string s_total = os.ToString();
                    s_total = s_total.Replace(" MB", "");
                    s_total = s_total.Replace(".", System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator); // Specific Inputation Sign 
                    // E.g. "512 MB" gives 512 * 1024 = 524288 in int arithmetic, then 536870912
                    // bytes.
                    double returnTEMP = checked(Conversions.ToInteger(s_total) * 1024) * 1024d;
                    snmp.Dispose();
                    snmp = null;
                    pdu = null;
                    oid = null;
                    vb = null;
                    response = null;
                    responseVb = null;
                    responseValue = null;
                    returnValue = checked((long)Math.Round(returnTEMP));
                }
                catch (Exception ex)
                {
                    ReturnErrorEvent?.Invoke("getSNMPQNAPMemFree - SNMP " + IPAddress, ex.Message);
                    if (!(snmp is null))
                    {
                        snmp.Dispose();
                        snmp = null;
                    }

                    return default;
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPQNAPMemFree - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        #endregion
        #region Cisco OIDS

        /// <summary>
        /// Reads one Cisco memory-pool value, which the agent sends as an unsigned 32-bit gauge,
        /// and returns it widened to long with no unit conversion.
        /// </summary>
        public long getSNMPCiscoMemUsed(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            long returnValue = default;
            try
            {
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout;
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries;
                Org.Snmp.Snmp_pp.Snmp snmp = null;
                try
                {

                    // Create the Manager target
                    snmp = new Org.Snmp.Snmp_pp.Snmp(false);
                    var AgentURL = new Org.Snmp.Snmp_pp.UdpAddress(IPAddress);
                    var version = Org.Snmp.Snmp_pp.SnmpVersion.VER1;

                    Org.Snmp.Snmp_pp.CTarget target = new Org.Snmp.Snmp_pp.CTarget(AgentURL, version, readcommunity, writecommunity);
                    // The trailing .1 is the pool index, so only that one pool's value is read.
                    Org.Snmp.Snmp_pp.Oid oid = new Org.Snmp.Snmp_pp.Oid("1.3.6.1.4.1.9.9.48.1.1.1.5.1");

                    // Create the variable binding
                    Org.Snmp.Snmp_pp.Vb vb = new Org.Snmp.Snmp_pp.Vb(oid);

                    // Create PDU and add the variable binding
                    Org.Snmp.Snmp_pp.PduType pType = Org.Snmp.Snmp_pp.PduType.Get;
                    Org.Snmp.Snmp_pp.Pdu pdu = new Org.Snmp.Snmp_pp.Pdu(pType, oid);

                    // Make the SNMP Query
                    Org.Snmp.Snmp_pp.Pdu response = snmp.Invoke(pdu, target);
                    Org.Snmp.Snmp_pp.Vb responseVb = response.Vbs[0];
                    Org.Snmp.Snmp_pp.SnmpSyntax responseValue = responseVb.Value;
                    // The reply must be a Gauge32; a reply of another type makes this cast throw,
                    // and the inner catch returns 0.
                    Org.Snmp.Snmp_pp.Gauge32 res = (Org.Snmp.Snmp_pp.Gauge32)responseValue;
                    snmp.Dispose();
                    snmp = null;
                    pdu = null;
                    oid = null;
                    vb = null;
                    response = null;
                    responseVb = null;
                    responseValue = null;
                    // The gauge is read as a 64-bit value, which can hold every unsigned 32-bit
                    // number, so large gauges stay positive in the long result.
                    returnValue = ((Org.Snmp.Snmp_pp.SnmpUInt32)res).ValueAsInt64;
                }
                catch (Exception ex)
                {
                    ReturnErrorEvent?.Invoke("getSNMPCiscoMemUsed - SNMP " + IPAddress, ex.Message);
                    if (!(snmp is null))
                    {
                        snmp.Dispose();
                        snmp = null;
                    }

                    return default;
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPCiscoMemUsed - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }

        /// <summary>
        /// Reads a signed 32-bit value from a Cisco scalar and returns it widened to long, with the
        /// same session handling as getSNMPCiscoMemUsed.
        /// </summary>
        public long getSNMPCiscoOldMemFree(string IPAddress, string readcommunity, string writecommunity, string OID)
        {
            long returnValue = default;
            try
            {
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultTimeout = _GlobalTimeout;
                Org.Snmp.Snmp_pp.SnmpTarget.DefaultRetries = _GlobalRetries;
                Org.Snmp.Snmp_pp.Snmp snmp = null;
                try
                {

                    // Create the Manager target
                    snmp = new Org.Snmp.Snmp_pp.Snmp(false);
                    var AgentURL = new Org.Snmp.Snmp_pp.UdpAddress(IPAddress);
                    var version = Org.Snmp.Snmp_pp.SnmpVersion.VER1;

                    Org.Snmp.Snmp_pp.CTarget target = new Org.Snmp.Snmp_pp.CTarget(AgentURL, version, readcommunity, writecommunity);
                    Org.Snmp.Snmp_pp.Oid oid = new Org.Snmp.Snmp_pp.Oid("1.3.6.1.4.1.9.2.1.8.0");

                    // Create the variable binding
                    Org.Snmp.Snmp_pp.Vb vb = new Org.Snmp.Snmp_pp.Vb(oid);

                    // Create PDU and add the variable binding
                    Org.Snmp.Snmp_pp.PduType pType = Org.Snmp.Snmp_pp.PduType.Get;
                    Org.Snmp.Snmp_pp.Pdu pdu = new Org.Snmp.Snmp_pp.Pdu(pType, oid);

                    // Make the SNMP Query
                    Org.Snmp.Snmp_pp.Pdu response = snmp.Invoke(pdu, target);
                    Org.Snmp.Snmp_pp.Vb responseVb = response.Vbs[0];
                    Org.Snmp.Snmp_pp.SnmpSyntax responseValue = responseVb.Value;
                    // This read expects SnmpInt32 rather than the Gauge32 of getSNMPCiscoMemUsed;
                    // a reply of another type throws here and gives 0.
                    Org.Snmp.Snmp_pp.SnmpInt32 res = (Org.Snmp.Snmp_pp.SnmpInt32)responseValue;
                    snmp.Dispose();
                    snmp = null;
                    pdu = null;
                    oid = null;
                    vb = null;
                    response = null;
                    responseVb = null;
                    responseValue = null;
                    // Widening int to long is lossless, so a negative value from the agent is
                    // returned as negative.
                    returnValue = res.Value;
                }
                catch (Exception ex)
                {
                    ReturnErrorEvent?.Invoke("getSNMPCiscoOldMemFree - SNMP " + IPAddress, ex.Message);
                    if (!(snmp is null))
                    {
                        snmp.Dispose();
                        snmp = null;
                    }

                    return default;
                }
            }
            catch (Exception ex)
            {
                ReturnErrorEvent?.Invoke("Error in getSNMPCiscoOldMemFree - Generel " + IPAddress, ex.Message);
            }
            return returnValue;
        }
        #endregion
    }
}
