' Holds a message string, an untyped action object and a filter Collection.
Imports PelbeVel.modGeneral
Public Class EventActionClass
    Public mEventLogMessage As String
    Public mEventAction As Object
    Public mEventFilter As Collection
End Class
