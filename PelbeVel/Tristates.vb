''' <summary>
''' TriTrue is 1, whereas a Visual Basic True converts to Integer as -1.
''' </summary>
Public Enum Tristates
  TriNull = -1
  TriFalse = 0
  TriTrue = 1
  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  dbnulls = TriNull
  dbfalse = TriFalse
  dbtrue = TriTrue
End Enum
