' Serializable data holder pairing an integer list ID with a description string.
Option Strict Off
Option Explicit On 
<Serializable()> Public Class MonitorListData

    Public MonitorListID As Integer
    Public MonitorListDescription As String
#Region "OBJECT MANAGEMENT"
    Sub New()
    End Sub
#End Region
End Class
