''' <summary>
''' Administrator is 0, which is also the default value of this enum.
''' </summary>
Public Enum UserRoles
  Administrator = 0
  User
  ReportUser
End Enum

Public Enum UserCredentialsStatus
  LoginPassed
  LoginFailed
  LoggedOut
  ChangePassword
End Enum
