''' <summary>
''' Data-only classes: one holds a private list, and the other holds public fields for a device,
''' message, severity, event number, two dates and a count.
''' </summary>
Public Class LogEventHandlerClass
    Private LogEventList As ArrayList
End Class
Public Class LogEventHandlerEvent
    Public Device As String
    Public Logmessage As String
    Public Severity As String
    Public EventNumber As Long
    Public StartDate As Date
    Public LastDate As Date
    Public Eventcounts As Long
End Class
