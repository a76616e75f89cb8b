''' <summary>
''' Pairs a log message string with a Long count; no methods.
''' </summary>
Public Class LogMessageClass
    Public mLogMessage As String
    Public mCount As Long
End Class
