''' <summary>
''' Models an LDAP query answer as nested lists: results carry status and response time, each entry
''' has a path and properties, and each property has values tagged with a type string. The AD_Audit
''' classes describe a directory connection, one by credential and agent IDs, the other with the
''' credential object itself.
''' </summary>
<Serializable()>
Public Class LDAPResults
    Public Status As Boolean
    Public StatusText As String
    Public ResponseTime As Integer
    ''' <summary>
    ''' This list is not created here, so it is Nothing until a caller assigns one.
    ''' </summary>
    Public Results As List(Of LDAPResult)

End Class

<Serializable()>
Public Class LDAPResult
    Public Path As String
    Public LDAPProperties As List(Of LDAPProperty)


End Class

<Serializable()>
Public Class LDAPProperty
    Public PropertyName As String
    Public Values As List(Of LDAPPropertyValue)

End Class

<Serializable()>
Public Class AD_Audit_Connection
    Public ID As String
    Public Name As String
    Public Description As String
    Public DeviceCredentialID As String
    Public NetworkAgentID As String
    Public Hostnames As String
    Public BaseDN As String
End Class

<Serializable()>
Public Class AD_Audit_LocalConnection
    Public ID As String
    Public Credential As DeviceCredential
    Public Hostnames As String
    Public BaseDN As String
End Class

<Serializable()>
Public Class LDAPPropertyValue
    ''' <summary>
    ''' Typed as Object so that values of any LDAP type fit; PropertyType tells a reader how to
    ''' treat it.
    ''' </summary>
    Public Value As Object
    Public PropertyType As String

End Class
