''' <summary>
''' Notification channels numbered from zero: Email 0 through CiscoSpark 5.
''' </summary>
Public Enum NotificationType
  Email = 0
  SMS
  slack
  Twitter
  MSTeams
  CiscoSpark
End Enum
