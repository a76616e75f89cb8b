''' <summary>
''' A network interface with its last traffic rates (ifInbps, ifOutbps); the fields are those of
''' SNMP_Interface_status.
''' </summary>
<Serializable> Public Class SNMP_Interface_with_stats
    Inherits SNMP_Interface_status
End Class
