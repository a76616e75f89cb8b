// Stand-in for the SNMP++ library: object identifiers and variable bindings.
using System;
using System.Linq;

namespace Org.Snmp.Snmp_pp
{
    public class Oid : SnmpSyntax
    {
        private readonly uint[] _ids;

        public Oid(string oid)
        {
            _ids = (oid ?? "").Trim().Trim('.').Split(new[] { '.' }, StringSplitOptions.RemoveEmptyEntries).Select(uint.Parse).ToArray();
        }

        internal Oid(uint[] ids) { _ids = ids; }

        public int Length => _ids.Length;
        public uint this[int index] => _ids[index];

        /// <summary>True when this OID lies below (or equals) the given root.</summary>
        public bool IsDescendantOf(Oid root)
        {
            if (root._ids.Length > _ids.Length) return false;
            for (int i = 0; i < root._ids.Length; i++)
                if (root._ids[i] != _ids[i]) return false;
            return true;
        }

        public int CompareTo(Oid other)
        {
            for (int i = 0; i < Math.Min(_ids.Length, other._ids.Length); i++)
                if (_ids[i] != other._ids[i]) return _ids[i].CompareTo(other._ids[i]);
            return _ids.Length.CompareTo(other._ids.Length);
        }

        internal override byte Tag => Ber.ObjectId;
        internal override byte[] Content() => Ber.OidContent(_ids);
        public override string ToString() => string.Join(".", _ids);
    }

    public class Vb
    {
        public Vb(Oid oid) : this(oid, new Null()) { }
        public Vb(Oid oid, SnmpSyntax value) { Oid = oid; Value = value; }
        public Oid Oid { get; }
        public SnmpSyntax Value { get; set; }
    }
}
