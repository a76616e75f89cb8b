using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Org.Snmp.Snmp_pp;

namespace NSSnmpInfo
{
    public partial class SNMP_Info
    {
        #region Events and settings

        public delegate void ReturnErrorEventHandler(string SubRoutine, string ErrorMessage);

        private ReturnErrorEventHandler ReturnErrorEvent;

        public event ReturnErrorEventHandler ReturnError
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { ReturnErrorEvent = (ReturnErrorEventHandler)Delegate.Combine(ReturnErrorEvent, value); }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { ReturnErrorEvent = (ReturnErrorEventHandler)Delegate.Remove(ReturnErrorEvent, value); }
        }

        /// <summary>
        /// Timeout in milliseconds and resends for the functions that set the SNMP++ defaults
        /// themselves.
        /// </summary>
        private int _GlobalTimeout = 5000;
        private int _GlobalRetries = 1;

        #endregion

        #region SNMP core

        /// <summary>
        /// Protocol version 1 is SNMPv1; 2 (and anything above) is SNMPv2c.
        /// </summary>
        private static SnmpVersion ToSnmpVersion(int version)
        {
            if (version <= 1)
                return SnmpVersion.VER1;
            return SnmpVersion.VER2;
        }

        /// <summary>
        /// Sends one request and returns the response. A timeout throws; an error status
        /// (noSuchName, readOnly ...) throws with the status in the message.
        /// </summary>
        private Pdu SNMPRequest(string IPAddress, string readcommunity, string writecommunity, int version, PduType pType, Vb[] vbs, int Timeout, int Retries, int Port)
        {
            using (Snmp snmp = new Snmp(false))
            {
                // Port 0 (not set on the credential) is the standard SNMP port.
                UdpAddress AgentURL = new UdpAddress(IPAddress + "/" + (Port > 0 ? Port : 161));
                CTarget target = new CTarget(AgentURL, ToSnmpVersion(version), readcommunity, writecommunity);
                // Set on the target, not through the static defaults, so parallel requests keep their own.
                target.Timeout = Timeout > 0 ? Timeout : _GlobalTimeout;
                target.Retries = Retries;
                Pdu response = snmp.Invoke(new Pdu(pType, vbs), target);
                if (response.ErrorStatus != 0)
                    throw new SnmpException("SNMP error status " + SNMPErrorText(response.ErrorStatus) + " (index " + response.ErrorIndex + ") from " + IPAddress);
                return response;
            }
        }

        private static string SNMPErrorText(int Status)
        {
            string[] Names = { "noError", "tooBig", "noSuchName", "badValue", "readOnly", "genErr", "noAccess", "wrongType", "wrongLength", "wrongEncoding", "wrongValue", "noCreation", "inconsistentValue", "resourceUnavailable", "commitFailed", "undoFailed", "authorizationError", "notWritable", "inconsistentName" };
            return Status >= 0 && Status < Names.Length ? Names[Status] : Status.ToString();
        }

        /// <summary>
        /// The SMI type name of a value, as stored in SNMP_Walk_Data.DataType.
        /// </summary>
        private static string SNMPTypeName(SnmpSyntax Value)
        {
            if (Value is Gauge32) return "Gauge32";
            if (Value is Counter32) return "Counter32";
            if (Value is TimeTicks) return "TimeTicks";
            if (Value is SnmpUInt32) return "UInteger32";
            if (Value is Counter64) return "Counter64";
            if (Value is SnmpInt32) return "Integer";
            if (Value is IpAddress) return "IpAddress";
            if (Value is Opaque) return "Opaque";
            if (Value is OctetStr) return "OctetString";
            if (Value is Oid) return "ObjectIdentifier";
            return "Null";
        }

        /// <summary>
        /// Integers become Int32, unsigned types Int64, Counter64 UInt64, strings and
        /// addresses text, binary octet strings Base64. Octet strings also keep their bytes in
        /// Raw.
        /// </summary>
        private static PelbeVel.SNMP_Walk_Data ToWalkData(Vb vb)
        {
            PelbeVel.SNMP_Walk_Data WD = new PelbeVel.SNMP_Walk_Data();
            WD.OID = vb.Oid.ToString();
            WD.DataType = SNMPTypeName(vb.Value);
            if (vb.Value is SnmpInt32)
                WD.Value = ((SnmpInt32)vb.Value).Value;
            else if (vb.Value is SnmpUInt32)
                WD.Value = ((SnmpUInt32)vb.Value).ValueAsInt64;
            else if (vb.Value is Counter64)
                WD.Value = ((Counter64)vb.Value).Value;
            else if (vb.Value is OctetStr && !(vb.Value is Opaque))
            {
                // Text stays text; binary octets (MAC addresses, bitmaps) are given as Base64.
                WD.Raw = ((OctetStr)vb.Value).Data;
                WD.Value = IsText(WD.Raw) ? vb.Value.ToString() : Convert.ToBase64String(WD.Raw);
            }
            else
                WD.Value = vb.Value.ToString();
            return WD;
        }

        private static bool IsText(byte[] Data)
        {
            if (!Array.TrueForAll(Data, b => b >= 0x20 || b == 0x09 || b == 0x0A || b == 0x0D))
                return false;
            try
            {
                new System.Text.UTF8Encoding(false, true).GetString(Data);
                return true;
            }
            catch (ArgumentException)
            {
                return false;
            }
        }

        /// <summary>
        /// True for the v2c exception values noSuchObject, noSuchInstance and endOfMibView.
        /// </summary>
        private static bool IsNoValue(SnmpSyntax Value)
        {
            return Value is Null && ((Null)Value).IsException;
        }

        /// <summary>
        /// Gets one value as text. An agent without the object gives the text of its answer
        /// ("noSuchObject", "noSuchName"); a timeout throws.
        /// </summary>
        public string SNMPGet(string IPAddress, string readcommunity, int version, string OID, int Timeout)
        {
            try
            {
                Pdu response = SNMPRequest(IPAddress, readcommunity, "", version, PduType.Get, new[] { new Vb(new Oid(OID)) }, Timeout, _GlobalRetries, 161);
                return response.Vbs[0].Value.ToString();
            }
            catch (SnmpException ex) when (ex.Message.StartsWith("SNMP error status"))
            {
                return ex.Message;
            }
        }

        /// <summary>
        /// Gets a TimeTicks value in hundredths of a second.
        /// </summary>
        public long SNMPGetTimeticks(string IPAddress, string readcommunity, int version, string OID, int Timeout)
        {
            Pdu response = SNMPRequest(IPAddress, readcommunity, "", version, PduType.Get, new[] { new Vb(new Oid(OID)) }, Timeout, _GlobalRetries, 161);
            return ((TimeTicks)response.Vbs[0].Value).ValueAsInt64;
        }

        /// <summary>
        /// Gets one value; null when the agent has no such object. A timeout throws.
        /// </summary>
        public PelbeVel.SNMP_Walk_Data SNMPGetData(string IPAddress, string readcommunity, int version, string OID, int Timeout)
        {
            Pdu response;
            try
            {
                response = SNMPRequest(IPAddress, readcommunity, "", version, PduType.Get, new[] { new Vb(new Oid(OID)) }, Timeout, _GlobalRetries, 161);
            }
            catch (SnmpException ex) when (ex.Message.StartsWith("SNMP error status"))
            {
                return null;
            }
            if (IsNoValue(response.Vbs[0].Value))
                return null;
            return ToWalkData(response.Vbs[0]);
        }

        /// <summary>
        /// Walks every object below OID with GETNEXT, in OID order. A timeout throws.
        /// </summary>
        public List<PelbeVel.SNMP_Walk_Data> WalkSubTree2(string IPAddress, string readcommunity, int version, string OID, int Timeout, int Port)
        {
            List<PelbeVel.SNMP_Walk_Data> WalkData = new List<PelbeVel.SNMP_Walk_Data>();
            Oid Root = new Oid(OID);
            Oid Current = Root;
            while (true)
            {
                Pdu response;
                try
                {
                    response = SNMPRequest(IPAddress, readcommunity, "", version, PduType.GetNext, new[] { new Vb(Current) }, Timeout, _GlobalRetries, Port);
                }
                catch (SnmpException ex) when (ex.Message.StartsWith("SNMP error status noSuchName"))
                {
                    // SNMPv1 ends the MIB view with noSuchName
                    break;
                }
                Vb vb = response.Vbs[0];
                if (IsNoValue(vb.Value) || !vb.Oid.IsDescendantOf(Root) || vb.Oid.CompareTo(Current) <= 0)
                    break;
                WalkData.Add(ToWalkData(vb));
                Current = vb.Oid;
            }
            return WalkData;
        }

        /// <summary>
        /// Gets the OIDs of a list of SNMP_Data_Value in one request. Objects the agent does not
        /// have are left out; null when an SNMPv1 agent rejects the request. A timeout throws.
        /// </summary>
        public List<PelbeVel.SNMP_Walk_Data> SNMPGetArrayToWalkData(string IPAddress, string readcommunity, int version, ArrayList OIDs, int Timeout, int Retries, int Port)
        {
            List<Vb> vbs = new List<Vb>();
            foreach (PelbeVel.SNMP_Data_Value DV in OIDs)
                vbs.Add(new Vb(new Oid(DV._OID)));
            Pdu response;
            try
            {
                response = SNMPRequest(IPAddress, readcommunity, "", version, PduType.Get, vbs.ToArray(), Timeout, Retries, Port);
            }
            catch (SnmpException ex) when (ex.Message.StartsWith("SNMP error status"))
            {
                ReturnErrorEvent?.Invoke("SNMPGetArrayToWalkData " + IPAddress, ex.Message);
                return null;
            }
            List<PelbeVel.SNMP_Walk_Data> WalkData = new List<PelbeVel.SNMP_Walk_Data>();
            foreach (Vb vb in response.Vbs)
            {
                if (!IsNoValue(vb.Value))
                    WalkData.Add(ToWalkData(vb));
            }
            return WalkData;
        }

        /// <summary>
        /// Walks table columns side by side with GETNEXT: one Vb[] per row, in the order of the
        /// given OIDs, until the first column leaves its subtree. A timeout throws.
        /// </summary>
        public ArrayList SNMPGetNextArray(string IPAddress, string readcommunity, int version, ArrayList OIDs, int Timeout, int Retries, int Port)
        {
            ArrayList Rows = new ArrayList();
            List<Oid> Roots = new List<Oid>();
            foreach (PelbeVel.SNMP_Data_Value DV in OIDs)
                Roots.Add(new Oid(DV._OID));
            Oid[] Current = Roots.ToArray();
            while (true)
            {
                Vb[] Request = Array.ConvertAll(Current, o => new Vb(o));
                Pdu response;
                try
                {
                    response = SNMPRequest(IPAddress, readcommunity, "", version, PduType.GetNext, Request, Timeout, Retries, Port);
                }
                catch (SnmpException ex) when (ex.Message.StartsWith("SNMP error status noSuchName"))
                {
                    break;
                }
                Vb[] Row = response.Vbs;
                if (Row.Length != Current.Length || IsNoValue(Row[0].Value) || !Row[0].Oid.IsDescendantOf(Roots[0]) || Row[0].Oid.CompareTo(Current[0]) <= 0)
                    break;
                Rows.Add(Row);
                Current = Array.ConvertAll(Row, vb => vb.Oid);
            }
            return Rows;
        }

        /// <summary>
        /// The load of each processor from the HOST-RESOURCES hrProcessorLoad column.
        /// </summary>
        public List<PelbeVel.SNMP_Walk_Data> getHostRessources_CPU_OIDS(string IPAddress, string readcommunity, int version)
        {
            return WalkSubTree2(IPAddress, readcommunity, version, "1.3.6.1.2.1.25.3.3.1.2", _GlobalTimeout, 161);
        }

        #endregion
    }
}
