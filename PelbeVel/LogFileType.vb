Public Enum LogFileType
  ''' <summary>
  ''' Values are implicit, 0 to 5 in declaration order.
  ''' </summary>
  STD ' = 0,
  CVS ' = 1,
  XML ' = 2,
  KIWI ' = 3,
  PIX ' = 4,
  Webtrends ' = 5,

  ''' <summary>
  ''' What a device log file holds.
  ''' </summary>
  FullOutPut = 6
  OnlyEventData
  StatusTypeOutPut
  UnKnown
  TextFile = STD
End Enum
