''' <summary>
''' Holds the state of one Windows service, including its process ID, start account, path and a
''' response time.
''' </summary>
<Serializable()> Public Class WindowsServiceInfo
    Public DisplayName As String
    Public StartMode As String
    Public State As String
    Public Name As String
    Public Description As String
    Public ResponseTime As Long
    Public PathName As String
    Public StartName As String
    Public ProcessID As Integer

    ''' <summary>
    ''' The service name, the same value as Name.
    ''' </summary>
    Public Property ServiceName As String
        Get
            ' ServiceName has no field of its own, so field-based serialization stores only Name,
            ' and ServiceName reflects it after loading.
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property
End Class
