''' <summary>
''' Start and end of a calendar range, as the getLast* date functions return it.
''' </summary>
<Serializable()> Public Class DateTimeRange
    Public StartDatetime As DateTime
    Public EndDateTime As DateTime
End Class
