' Keeps ChartCacheConf entries in an ArrayList and exposes them as an ICollection, with indexers
' by position and by ChartCacheID. Lookups by ID are linear scans comparing ChartCacheID with =,
' so the first match wins when IDs repeat. Save depends on Find to pick the slot it overwrites,
' while Add, Insert and the Remove variants change the list directly and report the new count.
' Several members catch exceptions and return Nothing, 0 or False instead of throwing.
Imports System.Threading

''' <summary>
''' Only ChartCacheConf objects belong in the inner list, because the indexers, Find, Contains and
''' Remove by ID cast each element to that type.
''' </summary>
<Serializable()> Public Class ChartCacheConfCollection
    Implements System.Collections.ICollection
    Public CreationDate As String
    Private ChartCacheArray As ArrayList

    Sub New()
        ChartCacheArray = New ArrayList()
    End Sub

    Default Public Property Item(ByVal index As Integer) As ChartCacheConf
        Get
            ' An index outside 0 to Count - 1 throws ArgumentOutOfRangeException; it does not
            ' return Nothing.
            Return DirectCast(ChartCacheArray(index), ChartCacheConf)
        End Get
        Set(ByVal Value As ChartCacheConf)
            ChartCacheArray(index) = Value
        End Set
    End Property

    Default Public ReadOnly Property Item(ByVal ChartCacheID As String) As ChartCacheConf
        Get
            ' A null or empty ID skips the search and yields Nothing.
            If Not String.IsNullOrEmpty(ChartCacheID) Then
                Try
                    'Lock Array
                    SyncLock ChartCacheArray.SyncRoot
                        ' The loop walks a ToArray snapshot, and returning from inside SyncLock
                        ' still releases the lock.
                        For Each Chart As ChartCacheConf In ChartCacheArray.ToArray
                            If Chart.ChartCacheID = ChartCacheID Then
                                Return Chart
                            End If
                        Next
                    End SyncLock
                Catch ex As Exception

                End Try

            End If
            ' Reached when the ID is empty, when nothing matches, or when the scan threw.
            Return Nothing
        End Get
    End Property

    Public Sub CopyTo(ByVal a As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ChartCacheArray.CopyTo(a, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            'Return the count of our Array
            Return ChartCacheArray.Count
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            ' Add, Insert and the Remove methods take no lock, so threads sharing an instance must
            ' synchronize around them.
            Return False
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' This enumerates the live list, so changing the list during a For Each makes the
        ' enumerator throw InvalidOperationException.
        Return ChartCacheArray.GetEnumerator()
    End Function

    Public Function Add(ByVal ChartConf As ChartCacheConf) As Integer
        ChartCacheArray.Add(ChartConf)
        ' Returns the new count, not the item's index: adding to an empty collection returns 1,
        ' while the item sits at index 0.
        Return ChartCacheArray.Count
    End Function

    Public Function Remove(ByVal Index As Integer) As Integer
        Try
            ' If the index is invalid, the exception is caught and the function ends without a
            ' Return, yielding the Integer default of 0.
            ChartCacheArray.RemoveAt(Index)
            Return ChartCacheArray.Count
        Catch ex As Exception

        End Try
    End Function

    Public Function Remove(ByVal ChartCacheID As String) As Integer
        Try
            Dim tmpChartCache As ChartCacheConf
            Dim CurrentIndex As Integer

            ' Returning right after RemoveAt means only the first matching entry is removed, and
            ' the loop never reads the shifted indexes.
            For CurrentIndex = 0 To ChartCacheArray.Count - 1
                tmpChartCache = DirectCast(ChartCacheArray(CurrentIndex), ChartCacheConf)
                If (tmpChartCache.ChartCacheID = ChartCacheID) Then
                    ChartCacheArray.RemoveAt(CurrentIndex)
                    Return ChartCacheArray.Count
                End If
            Next
            ' With no match, the count comes back unchanged, so callers can compare it with the
            ' count they had before the call.
            Return ChartCacheArray.Count
        Catch ex As Exception

        End Try
    End Function

    Public Function RemoveAt(ByVal Index As Integer) As Integer
        Try
            ChartCacheArray.RemoveAt(Index)
            Return ChartCacheArray.Count
        Catch ex As Exception
            ' A successful removal of the only item also returns 0, so 0 alone does not mean
            ' failure.
            Return 0
        End Try
    End Function

    Public Function Insert(ByVal Index As Integer, ByVal Item As Object) As Integer
        Try
            ' Item is not type-checked here; Index may run from 0 to Count, and Count appends at
            ' the end.
            ChartCacheArray.Insert(Index, Item)
            Return ChartCacheArray.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Sub Save(ByVal ChartCache As ChartCacheConf)
        Try
            Dim ChartIndex As Integer = Find(ChartCache.ChartCacheID)
            ' When the ID is absent, Find returns -1, the assignment throws and the catch swallows
            ' it, so Save never adds an entry.
            ChartCacheArray(ChartIndex) = ChartCache
        Catch ex As Exception

        End Try
    End Sub

    Public Function Find(ByVal ChartCacheID As String) As Integer
        Dim ChartCache As New ChartCacheConf
        Dim CurrentIndex As Long
        ' With IDs A, B, A in the list, searching for A returns 0, so the later duplicate is never
        ' reached.
        For CurrentIndex = 0 To ChartCacheArray.Count - 1
            ChartCache = CType(ChartCacheArray(CurrentIndex), ChartCacheConf)
            If ChartCache.ChartCacheID = ChartCacheID Then
                Return CurrentIndex
            End If
        Next
        ChartCache = Nothing
        Return -1
    End Function

    Public Function Contains(ByVal ChartCacheID As String) As Boolean
        Try
            Dim ChartCache As New ChartCacheConf
            Dim CurrentIndex As Long
            For CurrentIndex = 0 To ChartCacheArray.Count - 1
                ChartCache = CType(ChartCacheArray(CurrentIndex), ChartCacheConf)
                If ChartCache.ChartCacheID = ChartCacheID Then
                    Return True
                End If
            Next
            ChartCache = Nothing
            Return False
        Catch ex As Exception

        End Try
    End Function

End Class
