''' <summary>
''' A network interface of a device; the fields are those of SNMP_Interface_status.
''' </summary>
<Serializable> Public Class SNMP_Interface
    Inherits SNMP_Interface_status
End Class
