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

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Login = LoginPassed
  LoggedIn = LoginPassed
  UserNotFound = LoginFailed
  UserforcechangedPW = ChangePassword

  PasswordExpired = 4
  Disabled
End Enum
