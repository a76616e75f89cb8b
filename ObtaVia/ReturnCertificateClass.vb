' Plain data holder with public fields for an X509 certificate, a URI, a Boolean status with
' message and description, and a Long response time.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates


Public Class ReturnCertificateClass
    Public Cert As System.Security.Cryptography.X509Certificates.X509Certificate2
    Public URL As System.Uri
    Public Status As Boolean
    Public StatusMessage As String
    Public Description As String
    Public ResponseTime As Long
End Class
