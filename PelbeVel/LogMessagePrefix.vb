''' <summary>
''' A message prefix of an event action, with the alert kept for messages that start with it.
''' </summary>
<Serializable()> Public Class LogMessagePrefix
    Public Prefix As String
    Public AlertID As String
    Public AlertCounts As Long
    Public TimeFirstAlert As DateTime
End Class
