''' <summary>
''' One registered SNMP enterprise number and its company, read from the Enterprises
''' collection of MacOUI.db. Properties, because LiteDB maps properties.
''' </summary>
<Serializable()> Public Class Enterprises
    Property OID As Long
    Property Company As String
End Class
