' Pairs a filter name with untyped data held as Object.
Imports PelbeVel.modGeneral
Public Class EventFilter
    Public FilterName As String
    Public FilterData As Object
End Class
