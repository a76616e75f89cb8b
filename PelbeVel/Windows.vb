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
  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Install = Installed
  Uninstall = Uninstalled
End Enum

