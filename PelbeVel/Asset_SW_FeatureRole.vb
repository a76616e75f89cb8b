''' <summary>
''' One software feature or role of a device, where ParentRoleID refers to another role's RoleID.
''' </summary>
<Serializable()> Public Class Asset_SW_FeatureRole
    Public DeviceID As String
    Public RoleName As String
    Public RoleID As Integer
    Public ParentRoleID As Integer

End Class
