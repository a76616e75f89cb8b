''' <summary>
''' TriTrue is 1, whereas a Visual Basic True converts to Integer as -1.
''' </summary>
Public Enum Tristates
  TriNull = -1
  TriFalse = 0
  TriTrue = 1
End Enum
