// Stand-in for the SNMP++ library: its SnmpComp namespace, imported by the callers, who use none of its types.
namespace SnmpComp
{
    // A namespace only reaches the assembly through a type, so it holds this empty one.
    internal static class NamespaceMarker
    {
    }
}
