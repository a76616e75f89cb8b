''' <summary>
''' A service contract with its number, name, type and status, start, end and renew dates held as
''' Long values, the creator and renewer, and a VendorID pointing to its vendor.
''' </summary>
<Serializable()> Public Class Asset_ServiceContract
    Public ServiceContractID As String
    Public Number As String
    Public Name As String
    Public Description As String
    Public StartDate As Long
    Public EndDate As Long
    Public Type As String
    Public Status As Integer
    Public CreatedBy As String
    Public RenewDate As Long
    Public RenewedBy As String
    Public VendorID As String
End Class

''' <summary>
''' Vendor contact record, matched to contracts through VendorID.
''' </summary>
<Serializable()> Public Class Asset_ServiceContract_Vendor
    Public VendorID As String
    Public Name As String
    Public Address1 As String
    Public Address2 As String
    Public PostCode As String
    Public City As String
    Public Country As String
    Public Telephone As String
    Public Mobile As String
    Public Email As String
    Public ContactSirName As String
    Public ContactLastName As String
End Class

''' <summary>
''' Links one device, given by deviceID and serial number, to a contract through ServiceContractID.
''' </summary>
<Serializable()> Public Class Asset_ServiceContract_Device
    Public ServiceContractID As String
    Public deviceID As String
    Public SerialNumber As String
End Class
