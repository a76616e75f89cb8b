''' <summary>
''' All notifications of the server, saved as notificationsettings.xml and looked up by
''' NotificationID.
''' </summary>
<Serializable()> Public Class NotificationSettingsCollection
    Inherits List(Of NotificationSettings)

    Public Overloads Function Contains(ByVal NotificationID As String) As Boolean
        Return Exists(Function(n) n.NotificationID = NotificationID)
    End Function

    ''' <summary>
    ''' Nothing when no notification has this ID.
    ''' </summary>
    Public Overloads Function Find(ByVal NotificationID As String) As NotificationSettings
        Return MyBase.Find(Function(n) n.NotificationID = NotificationID)
    End Function

    ''' <summary>
    ''' Replaces the stored notification that has the same NotificationID; an unknown ID changes
    ''' nothing.
    ''' </summary>
    Public Sub Save(ByVal Notification As NotificationSettings)
        Dim Index As Integer = FindIndex(Function(n) n.NotificationID = Notification.NotificationID)
        If Index >= 0 Then Me(Index) = Notification
    End Sub

    ''' <summary>
    ''' True when a notification with this ID was removed.
    ''' </summary>
    Public Overloads Function Remove(ByVal NotificationID As String) As Boolean
        Return RemoveAll(Function(n) n.NotificationID = NotificationID) > 0
    End Function
End Class
