''' <summary>
''' The result of a report query: the DataSet with its status, paging counts and timing.
''' </summary>
<Serializable()> Public Class DataSetData
    Public Data As DataSet
    Public Status As Boolean
    Public StatusText As String
    Public TotalRecords As Long
    Public TotalPages As Long
    Public SqlString As String
    Public SqlCountString As String
    Public QueryTimeElapsed As Long
    Public QueryDateTime As String
End Class
