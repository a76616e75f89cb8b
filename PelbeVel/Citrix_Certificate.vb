''' <summary>
''' One certificate entry, with certificate and key file paths, input format and days left until
''' expiry.
''' </summary>
<Serializable()> Public Class Citrix_Certificate
    Public Index As String
    Public Name As String
    Public CertificatePath As String
    Public KeyPath As String
    Public InputFormat As String
    Public DaysToExpire As Integer
End Class
