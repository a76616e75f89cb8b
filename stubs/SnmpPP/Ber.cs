// Stand-in for the SNMP++ library: BER encoding and decoding of SNMP v1/v2c messages.
using System;
using System.Collections.Generic;
using System.IO;

namespace Org.Snmp.Snmp_pp
{
    internal static class Ber
    {
        internal const byte Integer = 0x02, OctetString = 0x04, Null = 0x05, ObjectId = 0x06, Sequence = 0x30;
        internal const byte IpAddress = 0x40, Counter32 = 0x41, Gauge32 = 0x42, TimeTicks = 0x43, Counter64 = 0x46;
        internal const byte NoSuchObject = 0x80, NoSuchInstance = 0x81, EndOfMibView = 0x82;

        internal static byte[] SignedContent(long value)
        {
            var bytes = new List<byte>();
            while (true)
            {
                bytes.Insert(0, (byte)(value & 0xFF));
                value >>= 8;
                if ((value == 0 && (bytes[0] & 0x80) == 0) || (value == -1 && (bytes[0] & 0x80) != 0)) break;
            }
            return bytes.ToArray();
        }

        internal static byte[] UnsignedContent(ulong value)
        {
            var bytes = new List<byte>();
            do { bytes.Insert(0, (byte)(value & 0xFF)); value >>= 8; } while (value != 0);
            if ((bytes[0] & 0x80) != 0) bytes.Insert(0, 0);
            return bytes.ToArray();
        }

        internal static byte[] OidContent(uint[] ids)
        {
            if (ids.Length < 2) throw new ArgumentException("An OID needs at least two sub-identifiers");
            var ms = new MemoryStream();
            WriteSubId(ms, ids[0] * 40 + ids[1]);
            for (int i = 2; i < ids.Length; i++) WriteSubId(ms, ids[i]);
            return ms.ToArray();
        }

        private static void WriteSubId(MemoryStream ms, uint id)
        {
            var bytes = new List<byte> { (byte)(id & 0x7F) };
            for (id >>= 7; id != 0; id >>= 7) bytes.Insert(0, (byte)(0x80 | (id & 0x7F)));
            ms.Write(bytes.ToArray(), 0, bytes.Count);
        }

        internal static byte[] Tlv(byte tag, params byte[][] parts)
        {
            int length = 0;
            foreach (var p in parts) length += p.Length;
            var ms = new MemoryStream();
            ms.WriteByte(tag);
            if (length < 0x80) ms.WriteByte((byte)length);
            else
            {
                var len = UnsignedContent((ulong)length);
                if (len[0] == 0 && len.Length > 1) len = SubArray(len, 1, len.Length - 1);
                ms.WriteByte((byte)(0x80 | len.Length));
                ms.Write(len, 0, len.Length);
            }
            foreach (var p in parts) ms.Write(p, 0, p.Length);
            return ms.ToArray();
        }

        internal static byte[] Encode(SnmpSyntax value) => Tlv(value.Tag, value.Content());

        internal static byte[] SubArray(byte[] data, int offset, int count)
        {
            var r = new byte[count];
            Array.Copy(data, offset, r, 0, count);
            return r;
        }

        /// <summary>Reads one TLV at pos; returns its tag and content and moves pos past it.</summary>
        internal static byte Read(byte[] data, ref int pos, out byte[] content)
        {
            if (pos + 2 > data.Length) throw new SnmpException("Malformed SNMP message");
            byte tag = data[pos++];
            int length = data[pos++];
            if ((length & 0x80) != 0)
            {
                int n = length & 0x7F;
                if (n == 0 || n > 4 || pos + n > data.Length) throw new SnmpException("Malformed SNMP length");
                length = 0;
                for (int i = 0; i < n; i++) length = (length << 8) | data[pos++];
            }
            if (length < 0 || pos + length > data.Length) throw new SnmpException("Malformed SNMP message");
            content = SubArray(data, pos, length);
            pos += length;
            return tag;
        }

        internal static long ToSigned(byte[] c)
        {
            long v = c.Length > 0 && (c[0] & 0x80) != 0 ? -1 : 0;
            foreach (var b in c) v = (v << 8) | b;
            return v;
        }

        internal static ulong ToUnsigned(byte[] c)
        {
            ulong v = 0;
            foreach (var b in c) v = (v << 8) | b;
            return v;
        }

        internal static Oid ToOid(byte[] c)
        {
            var ids = new List<uint>();
            uint v = 0;
            foreach (var b in c)
            {
                v = (v << 7) | (uint)(b & 0x7F);
                if ((b & 0x80) != 0) continue;
                if (ids.Count == 0)
                {
                    uint first = Math.Min(v / 40, 2);
                    ids.Add(first);
                    ids.Add(v - first * 40);
                }
                else ids.Add(v);
                v = 0;
            }
            return new Oid(ids.ToArray());
        }

        internal static SnmpSyntax ToValue(byte tag, byte[] c)
        {
            switch (tag)
            {
                case Integer: return new SnmpInt32((int)ToSigned(c));
                case OctetString: return new OctetStr(c);
                case Null:
                case NoSuchObject:
                case NoSuchInstance:
                case EndOfMibView: return new Null(tag);
                case ObjectId: return ToOid(c);
                case IpAddress: return new IpAddress(c);
                case Counter32: return new Counter32((uint)ToUnsigned(c));
                case Gauge32: return new Gauge32((uint)ToUnsigned(c));
                case TimeTicks: return new TimeTicks((uint)ToUnsigned(c));
                case Counter64: return new Counter64(ToUnsigned(c));
                default: return new Opaque(tag, c);
            }
        }
    }
}
