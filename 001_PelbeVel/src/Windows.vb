''' <summary>
''' Values start at 1, so 0 matches neither state.
''' </summary>
Public Enum WindowsServiceInstallState
  ' Summary:
  '     The service is installed.
  Installed = 1
  '
  ' Summary:
  '     This service is not installed.
  Uninstalled = 2
End Enum

''' <summary>
''' Negative values report failures and positive values report product states; numbers between the
''' listed values have no member.
''' </summary>
Public Enum InstallStateInfo
  ' Summary:
  '     The configuration information cannot be read.
  BadConfigureation = -6
  ' Summary:
  '     An invalid parameter was passed to the called function.
  InvalidArgument = -2
  ' Summary:
  '     The package specified is not a Windows Installer package.
  UnknownPackage = -1
  ' Summary:
  '     The product is advertised but not installed.
  Advertised = 1
  ' Summary:
  '     The product is neither advertised or installed.
  Absent = 2
  ' Summary:
  '     The product is installed for the current user.
  Installed = 6
End Enum
