''' <summary>
''' DateTime fields stay at DateTime.MinValue until they are set, for example ApprovalDatetime
''' before any approval.
''' </summary>
<Serializable()> Public Class WindowsServicesBaseline
    Public BaselineID As String 'Unique Baseline ID
    Public DeviceID As String 'NetworkDeviceID
    Public Hostname As String
    Public IPAddress As String
    Public BaselineDatetime As DateTime 'recorded Datetime
    Public BaselineStatus As Boolean 'Valid or not
    Public CompareFile As String 'Filename where become the orginal data for compare
    Public CurrentFile As String 'Latest proccessed file to compare whit Basefile Services
    Public DiffStatus As Boolean 'Is any difference
    Public ApprovalDatetime As DateTime 'Approval Datetime
    Public ApprovedBy As String ' Approved By 
    Public ApprovalState As Boolean 'Approval State ( True - Approved, False - Not Approved, not this)
    Public Description As String 'Description about this baseline (What, can be seen on the date of the served)
End Class
