// Stand-in for the SNMP++ library: protocol data units.
using System.Collections.Generic;
using System.Linq;

namespace Org.Snmp.Snmp_pp
{
    /// <summary>
    /// This stub defines only Get, GetNext, Response and Set, while SNMP++ also supports GetBulk,
    /// Inform, trap and report PDUs.
    /// </summary>
    public enum PduType
    {
        Get = 0xA0,
        GetNext = 0xA1,
        Response = 0xA2,
        Set = 0xA3
    }

    public class Pdu
    {
        public Pdu(PduType type, Oid oid) : this(type, new[] { new Vb(oid) }) { }

        public Pdu(PduType type, Vb[] vbs)
        {
            Type = type;
            Vbs = vbs;
        }

        public PduType Type { get; }
        public Vb[] Vbs { get; }
        public int RequestId { get; internal set; }
        /// <summary>The agent's error-status (0 = noError, 2 = noSuchName, …).</summary>
        public int ErrorStatus { get; internal set; }
        public int ErrorIndex { get; internal set; }

        internal byte[] Encode(SnmpVersion version, string community)
        {
            var vbs = Vbs.Select(vb => Ber.Tlv(Ber.Sequence, Ber.Encode(vb.Oid), Ber.Encode(vb.Value ?? new Null()))).ToArray();
            var pdu = Ber.Tlv((byte)Type,
                Ber.Tlv(Ber.Integer, Ber.SignedContent(RequestId)),
                Ber.Tlv(Ber.Integer, Ber.SignedContent(ErrorStatus)),
                Ber.Tlv(Ber.Integer, Ber.SignedContent(ErrorIndex)),
                Ber.Tlv(Ber.Sequence, vbs));
            return Ber.Tlv(Ber.Sequence,
                Ber.Tlv(Ber.Integer, Ber.SignedContent((int)version)),
                Ber.Encode(new OctetStr(community)),
                pdu);
        }

        /// <summary>Decodes a whole SNMP message; returns null when it is not a v1/v2c response.</summary>
        internal static Pdu Decode(byte[] data)
        {
            int pos = 0;
            byte[] message, part;
            if (Ber.Read(data, ref pos, out message) != Ber.Sequence) return null;
            pos = 0;
            Ber.Read(message, ref pos, out part);            // version
            Ber.Read(message, ref pos, out part);            // community
            byte[] body;
            // Any PDU other than a Response, such as a trap or report, makes this stub return
            // null, unlike SNMP++, which can receive those.
            if (Ber.Read(message, ref pos, out body) != (byte)PduType.Response) return null;
            pos = 0;
            byte[] reqId, status, index, list;
            Ber.Read(body, ref pos, out reqId);
            Ber.Read(body, ref pos, out status);
            Ber.Read(body, ref pos, out index);
            Ber.Read(body, ref pos, out list);
            var vbs = new List<Vb>();
            pos = 0;
            while (pos < list.Length)
            {
                byte[] vb, oid, value;
                Ber.Read(list, ref pos, out vb);
                int p = 0;
                Ber.Read(vb, ref p, out oid);
                byte tag = Ber.Read(vb, ref p, out value);
                vbs.Add(new Vb(Ber.ToOid(oid), Ber.ToValue(tag, value)));
            }
            return new Pdu(PduType.Response, vbs.ToArray())
            {
                RequestId = (int)Ber.ToSigned(reqId),
                ErrorStatus = (int)Ber.ToSigned(status),
                ErrorIndex = (int)Ber.ToSigned(index)
            };
        }
    }
}
