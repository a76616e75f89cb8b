''' <summary>
''' A console user's profile, stored as &lt;UserProfilePath&gt;\&lt;Username&gt;.xml.
''' </summary>
<Serializable()> Public Class UserProfile
    Public Username As String
End Class
