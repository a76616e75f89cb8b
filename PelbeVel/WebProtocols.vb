''' <summary>
''' Web protocol kinds, implicitly numbered zero through five in declaration order.
''' </summary>
Public Enum WebProtocols
  HTTP
  HTTPS
  FTP
  POP3
  SMTP
  SNTP
End Enum
