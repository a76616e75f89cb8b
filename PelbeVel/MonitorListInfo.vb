''' <summary>
''' A monitor list (MONITORGROUPS) under the names the server uses; the values are those of
''' MonitorListData.
''' </summary>
<Serializable()> Public Class MonitorListInfo
    Inherits MonitorListData

    Public Property ID As Integer
        Get
            Return MonitorListID
        End Get
        Set(ByVal value As Integer)
            MonitorListID = value
        End Set
    End Property

    Public Property Description As String
        Get
            Return MonitorListDescription
        End Get
        Set(ByVal value As String)
            MonitorListDescription = value
        End Set
    End Property
End Class
