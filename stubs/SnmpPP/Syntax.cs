// Stand-in for the SNMP++ library: the SMI value types carried in variable bindings.
using System;
using System.Text;

namespace Org.Snmp.Snmp_pp
{
    public abstract class SnmpSyntax
    {
        internal abstract byte Tag { get; }
        internal abstract byte[] Content();
    }

    public class SnmpInt32 : SnmpSyntax
    {
        public SnmpInt32(int value) { Value = value; }
        public int Value { get; }
        internal override byte Tag => Ber.Integer;
        internal override byte[] Content() => Ber.SignedContent(Value);
        public override string ToString() => Value.ToString();
    }

    public class SnmpUInt32 : SnmpSyntax
    {
        private readonly byte _tag;
        public SnmpUInt32(uint value) : this(Ber.Gauge32, value) { }
        internal SnmpUInt32(byte tag, uint value) { _tag = tag; Value = value; }
        public uint Value { get; }
        public long ValueAsInt64 => Value;
        internal override byte Tag => _tag;
        internal override byte[] Content() => Ber.UnsignedContent(Value);
        public override string ToString() => Value.ToString();
    }

    public class Gauge32 : SnmpUInt32
    {
        public Gauge32(uint value) : base(Ber.Gauge32, value) { }
    }

    public class Counter32 : SnmpUInt32
    {
        public Counter32(uint value) : base(Ber.Counter32, value) { }
    }

    public class TimeTicks : SnmpUInt32
    {
        public TimeTicks(uint value) : base(Ber.TimeTicks, value) { }
    }

    public class Counter64 : SnmpSyntax
    {
        public Counter64(ulong value) { Value = value; }
        public ulong Value { get; }
        internal override byte Tag => Ber.Counter64;
        internal override byte[] Content() => Ber.UnsignedContent(Value);
        public override string ToString() => Value.ToString();
    }

    public class OctetStr : SnmpSyntax
    {
        public OctetStr(string value) : this(Encoding.UTF8.GetBytes(value ?? "")) { }
        public OctetStr(byte[] value) { Data = value ?? new byte[0]; }
        public byte[] Data { get; }
        internal override byte Tag => Ber.OctetString;
        internal override byte[] Content() => Data;
        public override string ToString() => Encoding.UTF8.GetString(Data);
        public static explicit operator string(OctetStr value) => value.ToString();
    }

    public class IpAddress : SnmpSyntax
    {
        public IpAddress(byte[] value) { Data = value; }
        public byte[] Data { get; }
        internal override byte Tag => Ber.IpAddress;
        internal override byte[] Content() => Data;
        public override string ToString() => string.Join(".", Array.ConvertAll(Data, b => b.ToString()));
    }

    /// <summary>NULL, and the v2c exception values noSuchObject, noSuchInstance and endOfMibView.</summary>
    public class Null : SnmpSyntax
    {
        private readonly byte _tag;
        public Null() : this(Ber.Null) { }
        internal Null(byte tag) { _tag = tag; }
        public bool IsException => _tag != Ber.Null;
        public bool IsEndOfMibView => _tag == Ber.EndOfMibView;
        internal override byte Tag => _tag;
        internal override byte[] Content() => new byte[0];
        public override string ToString()
        {
            switch (_tag)
            {
                case Ber.NoSuchObject: return "noSuchObject";
                case Ber.NoSuchInstance: return "noSuchInstance";
                case Ber.EndOfMibView: return "endOfMibView";
                default: return "";
            }
        }
    }

    /// <summary>Any other application type (Opaque, NsapAddress …), kept as its raw bytes.</summary>
    public class Opaque : OctetStr
    {
        private readonly byte _tag;
        internal Opaque(byte tag, byte[] value) : base(value) { _tag = tag; }
        internal override byte Tag => _tag;
    }
}
