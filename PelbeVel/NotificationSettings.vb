''' <summary>
''' One notification target. Notification_Settings holds its parameters in order, for
''' example From, To, Subject and Body for Email, or UserID and Message for SMS.
''' </summary>
<Serializable()> Public Class NotificationSettings
    Public NotificationID As String
    Public Description As String
    Public Enabled As Boolean
    Public Notification_Type As NotificationType
    Public Notification_Settings As ArrayList
End Class
