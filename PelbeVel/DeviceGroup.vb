Public Enum ThresholdCheckType
  Equal '= 0,
  Less '= 1,
  Greater '= 2,
  ''' <summary>
  ''' These numbers continue implicitly from 2, so LessThan is 4 and GreaterThan is 5.
  ''' </summary>
  NotEqual
  LessThan
  GreaterThan

  ''' <summary>
  ''' Names the server code uses for the members above.
  ''' </summary>
  Equal_To = Equal
  Not_Equal_To = NotEqual
  Less_Than = LessThan
  Greater_Than = GreaterThan

  GreaterThanOrEqual = 6
  CheckHigher
  Activated
  InActivated
End Enum

Public Enum PredefinedTimeRange
  Min5
  Min10
  Min15
  Min20
  Min25
  Min30
  Min45
  Min60
  Hour2
  Hour3
  Hour4
  Hour5
  Hour6
  Hour7
  Hour8
  Hour9
  Hour10
End Enum
