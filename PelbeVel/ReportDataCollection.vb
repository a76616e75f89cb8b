''' <summary>
''' Keeps ReportData definitions in an ArrayList and looks them up by position or by ReportToken.
''' The server loads it from its reports XML file.
''' </summary>
<Serializable()> Public Class ReportDataCollection
    Implements System.Collections.ICollection
    Private ReportArray As New ArrayList

    Default Public Property Item(ByVal index As Integer) As ReportData
        Get
            Return DirectCast(ReportArray(index), ReportData)
        End Get
        Set(ByVal Value As ReportData)
            ReportArray(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing when no report has this token.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal ReportToken As String) As ReportData
        Get
            Dim index As Integer = Find(ReportToken)
            If index = -1 Then Return Nothing
            Return DirectCast(ReportArray(index), ReportData)
        End Get
    End Property

    Public Sub CopyTo(ByVal a As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ReportArray.CopyTo(a, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return ReportArray.Count
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return ReportArray.GetEnumerator()
    End Function

    Public Function Add(ByVal Report As ReportData) As Integer
        ReportArray.Add(Report)
        Return ReportArray.Count
    End Function

    Public Sub Clear()
        ReportArray.Clear()
    End Sub

    ''' <summary>
    ''' Returns the index of the first report whose ReportToken matches, or -1 when none does.
    ''' </summary>
    Public Function Find(ByVal ReportToken As String) As Integer
        For CurrentIndex As Integer = 0 To ReportArray.Count - 1
            If DirectCast(ReportArray(CurrentIndex), ReportData).ReportToken = ReportToken Then
                Return CurrentIndex
            End If
        Next
        Return -1
    End Function
End Class
